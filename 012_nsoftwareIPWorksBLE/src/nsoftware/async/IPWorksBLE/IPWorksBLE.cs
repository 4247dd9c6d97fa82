/*
 * Exposes native Bluetooth LE characteristic, descriptor and service objects through public
 * wrapper classes, list adapters and enumerators, and defines the license provider and exception
 * type used with them. Each wrapper holds one native object and forwards every property to it,
 * rethrowing a caught NativeException as an IPWorksBLEException. Each list keeps native objects in
 * a backing IList. It unwraps values on the way in and builds wrappers on the way out, and it
 * rejects every change when it was created read-only. The license provider checks for a saved key
 * only in runtime mode. Otherwise it tries to read a key and save it in the context.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using nsoftware.IPWorksBLE;
using nsoftware.IPWorksBLE.Cryptography;
using System.Collections;
using System.Collections.Generic;

namespace nsoftware.@async.IPWorksBLE {

/// <summary>
/// GetLicense returns null for a null context. At runtime, when a saved key is found, it returns a
/// handle built from that key. In every other case it returns a handle built with null, after
/// trying to read a key and store it in the context.
/// </summary>
sealed class BleclientExtraValues : LicenseProvider {
  public override License GetLicense(LicenseContext context, Type type, object instance, bool allowExceptions) {
  // Stays null unless a saved runtime key is found; the fallback block below is entered only while
  // it is still null.
  LicenseHandle @ipworksble = null;
  if (context == null) return null;
  // Saved keys are consulted only in runtime usage mode; at design time control goes straight to
  // the fallback read.
  if (context.UsageMode == LicenseUsageMode.Runtime) {
    string runtimeLicense = null;
    try {
      // A SecurityException from the context is swallowed, leaving runtimeLicense null so the
      // fallback runs instead of the call failing.
      runtimeLicense = context.GetSavedLicenseKey(type, null);
    }
    catch (System.Security.SecurityException) {
    }
    if (runtimeLicense != null) {
      // The key is encoded with the system default encoding and a trailing NUL character is
      // appended first, so a key of n characters in a single-byte encoding yields n + 1 bytes.
      @ipworksble = new LicenseHandle(System.Text.Encoding.Default.GetBytes(runtimeLicense + "\0"));
      // The instance is cast to Bleclient, so any other instance type throws InvalidCastException
      // here; the saved key is copied onto its RuntimeLicense property.
      Bleclient r = (Bleclient)instance;      r.RuntimeLicense = runtimeLicense;}
    if (@ipworksble != null)
      return @ipworksble;
  }
  // When reached, the handle is always still null, because a non-null one was already returned;
  // this block therefore runs at design time and when no saved key exists.
  if (@ipworksble == null) {
    string _licenseKey = null;
    // Placeholder for the ref argument; its value is not read afterwards.
    int _ = 0;
    try {
      // Any exception thrown while reading is swallowed, leaving the key null so nothing is saved.
      _licenseKey = LicenseKeyReader.ci(40, type, ref _);
    } catch(Exception) {}
    // Only a non-null key is stored in the context, keyed by the requested type.
    if (_licenseKey != null) context.SetSavedLicenseKey(type, _licenseKey);
  }
    // Final result on every path that did not return earlier: a handle constructed with null, even
    // when a key was just saved.
    return new LicenseHandle(null);
  }
 
  public BleclientExtraValues() : base() {}
}  //end BleclientExtraValues

	/// <summary>
	/// Wraps one native characteristic object. Every property forwards to it and rethrows
	/// NativeException as IPWorksBLEException, and the ExpandableObjectConverter lets property
	/// grids show it as an expandable node.
	/// </summary>
	[
		TypeConverter(typeof(ExpandableObjectConverter)),
	]
  public class Characteristic : ICloneable, IDisposable, ISerializableProperties
  {
    /// <summary>
    /// Used by the list adapters to wrap an existing native object; the reference is stored as
    /// given.
    /// </summary>
    internal Characteristic(Characteristic2 obj)
    {
      this.obj = obj;
    }

    /// <summary>
    /// Hands back the stored native object itself, which the lists use to store and compare the
    /// underlying object rather than the wrapper.
    /// </summary>
    internal Characteristic2 Unwrap()
    {
      return obj;
    }

    /// <summary>
    /// Set to null by Dispose; later member calls then dereference null and throw
    /// NullReferenceException, which the NativeException handlers do not catch.
    /// </summary>
    private Characteristic2 obj = null;
    /// <summary>
    /// A Characteristic made with this constructor gets a new native object of its own instead of
    /// wrapping one from a list.
    /// </summary>
    public Characteristic()
    {
      obj = new Characteristic2();
    }

    /// <summary>
    /// Read-only: the value comes from CanNotify on the native object.
    /// </summary>
    [DefaultValue(false)]public bool CanSubscribe
    {
      get
      {
        try
        {
          return obj.CanNotify();
        }
        catch(NativeException e)
        {
          throw new IPWorksBLEException(e);
        }
      }
    }

    [DefaultValue("")]public string Description
    {
      get
      {
        try
        {
          return obj.GetUuid();
        }
        catch(NativeException e)
        {
          throw new IPWorksBLEException(e);
        }
      }
    }

    /// <summary>
    /// Raw flag bits from GetPropertyFlags, passed through as an int without decoding.
    /// </summary>
    [DefaultValue(0)]public int Flags
    {
      get
      {
        try
        {
          return obj.GetPropertyFlags();
        }
        catch(NativeException e)
        {
          throw new IPWorksBLEException(e);
        }
      }
    }

    [DefaultValue("")]public string Id
    {
      get
      {
        try
        {
          return obj.GetIdentifier();
        }
        catch(NativeException e)
        {
          throw new IPWorksBLEException(e);
        }
      }
    }

    /// <summary>
    /// Write-only: the value goes to SetNotifyEnabled, and there is no getter to read the state
    /// back.
    /// </summary>
    [DefaultValue(false)]public bool Subscribed
    {
      set
      {
        try
        {
          obj.SetNotifyEnabled(value);
        }
        catch(NativeException e)
        {
          throw new IPWorksBLEException(e);
        }
      }
    }

    [DefaultValue("")]public string UserDescription
    {
      get
      {
        try
        {
          return obj.GetUserDescription();
        }
        catch(NativeException e)
        {
          throw new IPWorksBLEException(e);
        }
      }

      set
      {
        try
        {
          obj.SetUserDescription(value);
        }
        catch(NativeException e)
        {
          throw new IPWorksBLEException(e);
        }
      }
    }

    [DefaultValue("")]public string Uuid
    {
      get
      {
        try
        {
          return obj.GetUuidUpper();
        }
        catch(NativeException e)
        {
          throw new IPWorksBLEException(e);
        }
      }
    }

    /// <summary>
    /// DefaultValue(-1) is designer and serializer metadata; the returned value is whatever
    /// GetExponent gives.
    /// </summary>
    [DefaultValue(-1)]public int ValueExponent
    {
      get
      {
        try
        {
          return obj.GetExponent();
        }
        catch(NativeException e)
        {
          throw new IPWorksBLEException(e);
        }
      }
    }

    /// <summary>
    /// The native int is cast straight to ValueFormats; a number with no named member still casts
    /// without error.
    /// </summary>
    [DefaultValue(ValueFormats.vfUndefined)]public ValueFormats ValueFormat
    {
      get
      {
        try
        {
          return (ValueFormats) obj.GetFormatType();
        }
        catch(NativeException e)
        {
          throw new IPWorksBLEException(e);
        }
      }
    }

    [DefaultValue(0)]public int ValueFormatCount
    {
      get
      {
        try
        {
          return obj.GetFormatCount();
        }
        catch(NativeException e)
        {
          throw new IPWorksBLEException(e);
        }
      }
    }

    /// <summary>
    /// Both get and set go to the native object, and a NativeException from either direction is
    /// rethrown as IPWorksBLEException.
    /// </summary>
    [DefaultValue(-1)]public int ValueFormatIndex
    {
      get
      {
        try
        {
          return obj.GetFormatIndex();
        }
        catch(NativeException e)
        {
          throw new IPWorksBLEException(e);
        }
      }

      set
      {
        try
        {
          obj.SetFormatIndex(value);
        }
        catch(NativeException e)
        {
          throw new IPWorksBLEException(e);
        }
      }
    }

    [DefaultValue("")]public string ValueUnit
    {
      get
      {
        try
        {
          return obj.GetUnit();
        }
        catch(NativeException e)
        {
          throw new IPWorksBLEException(e);
        }
      }
    }

    /// <summary>
    /// Disposes the native object only if it implements IDisposable, then drops the reference; a
    /// second call finds null and does nothing.
    /// </summary>
    public void Dispose()
    {
      if (obj != null && (object)obj is IDisposable)
      {
        ((IDisposable)(object)obj).Dispose();
      }
      obj = null;
    }

    /// <summary>
    /// Wraps the native object's clone in a new Characteristic; after Dispose, obj is null and this
    /// throws NullReferenceException.
    /// </summary>
    public object Clone()
    {
      return new Characteristic((Characteristic2)obj.Clone());
    }
		/// <summary>
		/// Delegates when the native object implements ISerializableProperties, otherwise returns
		/// an empty array.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]public string[] GetDescriptiveProps()
		{
			if ((object)obj is ISerializableProperties) 
 				return ((ISerializableProperties)(object)obj).GetDescriptiveProps();
			else
				return new string[0];
    }

		/// <summary>
		/// Same delegation; returns false when the native object does not implement
		/// ISerializableProperties.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]public bool GetShouldSerialize()
		{
			if ((object)obj is ISerializableProperties) 
 				return ((ISerializableProperties)(object)obj).GetShouldSerialize();
			else
				return false;
    }
	} // Characteristic

    /// <summary>
    /// Typed and untyped list view over a backing IList of native characteristic objects. Arguments
    /// are unwrapped to their native object, items read out are wrapped, and null passes through as
    /// null in both directions. Every mutator checks readOnly first and throws
    /// NotSupportedException, while reads, searches and copies work in either mode.
    /// </summary>
    public sealed class CharacteristicList : ICloneable, IList, IList<Characteristic>
    {      
		/// <summary>
		/// The reference is kept as passed in, so changes made through this adapter or directly on
		/// the backing list are seen by both.
		/// </summary>
		private IList m_List = null;
		private bool readOnly = false;
		internal CharacteristicList(IList list, bool readOnly)
		{
			m_List = list;
			this.readOnly = readOnly;
		}

		public void Add(Characteristic value)
		{
			// The check comes before any access to m_List, so a read-only list is left unchanged.
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
			m_List.Add(UnwrapHelper(value));
		}

		public bool Contains(Characteristic value)
		{
			// The argument is unwrapped, so the search runs on native objects and a wrapper
			// obtained from an earlier read is found again even though each read makes a new
			// wrapper.
			return m_List.Contains(UnwrapHelper(value));
		}

		public int IndexOf(Characteristic value)
		{
			return m_List.IndexOf(UnwrapHelper(value));
		}

		public void Insert(int index, Characteristic value)
		{
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
			m_List.Insert(index, UnwrapHelper(value));
		}

		/// <summary>
		/// The result comes from Contains before removal, because IList.Remove reports nothing; it
		/// is true only if the native object was present.
		/// </summary>
		public bool Remove(Characteristic value)
		{
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");

			bool contains = m_List.Contains(UnwrapHelper(value));
			m_List.Remove(UnwrapHelper(value));
			return contains;
		}

		/// <summary>
		/// Copies via the typed enumerator and stops silently when the array is full. For example,
		/// 5 items copied into a length-4 array at index 2 fill only slots 2 and 3.
		/// </summary>
		public void CopyTo(Characteristic[] array, int index)
		{
			IEnumerator enumerator = GetEnumerator();
			while (enumerator.MoveNext() && index < array.Length)
				array.SetValue(WrapHelper(enumerator.Current), index++);
		}

		public IEnumerator<Characteristic> GetEnumerator()
		{
			// Each call gives a new enumerator over m_List that wraps items only as Current is
			// read.
			return new CharacteristicEnumerator(m_List.GetEnumerator(), new WrapFunction(Wrap));
		}

		/// <summary>
		/// Untyped Add returns the index reported by the backing list.
		/// </summary>
		public int Add(object value)
		{
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");

			return m_List.Add(UnwrapHelper(value));
		}

		public bool Contains(object value)
		{
			return m_List.Contains(UnwrapHelper(value));
		}

		public int IndexOf(object value)
		{
			return m_List.IndexOf(UnwrapHelper(value));
		}

		public void Insert(int index, object value)
		{
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");

			m_List.Insert(index, UnwrapHelper(value));
		}

		/// <summary>
		/// Explicit IList indexer with the same wrap, unwrap and read-only rules as the typed
		/// indexer.
		/// </summary>
		object IList.this[int index]
		{
			get
			{
				return WrapHelper(m_List[index]);
			}
			set
			{
				if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");

				m_List[index] = UnwrapHelper(value);
			}
		}

		public void Remove(object value)
		{
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");

			m_List.Remove(UnwrapHelper(value));
		}

		/// <summary>
		/// The same bounded copy as the typed overload, but it enumerates m_List directly and wraps
		/// each raw item.
		/// </summary>
		public void CopyTo(Array array, int index)
		{
			IEnumerator enumerator = m_List.GetEnumerator();
			while (enumerator.MoveNext() && index < array.Length)
				array.SetValue(WrapHelper(enumerator.Current), index++);
		}
		
		/// <summary>
		/// A Characteristic is returned unchanged; anything else is cast to Characteristic2 and
		/// wrapped in a new object, so reading one slot twice yields two distinct wrappers.
		/// </summary>
		private static object Wrap(object o)
		{
			if (o is Characteristic)
				return o;
			else
				return new Characteristic((Characteristic2)o);
		}

		/// <summary>
		/// The inverse of Wrap: native objects pass through, and anything else must be a
		/// Characteristic or the cast throws InvalidCastException.
		/// </summary>
		private static object Unwrap(object o)
		{
			if (o is Characteristic2)
				return o;
			else
				return ((Characteristic)o).Unwrap();
		}

		/// <summary>
		/// A null stored item reads back as null instead of reaching the cast in Wrap.
		/// </summary>
		private object WrapHelper(object o)
		{
			return (o == null) ? null : Wrap(o);
		}

		/// <summary>
		/// A null argument is stored or searched as null instead of reaching the cast in Unwrap.
		/// </summary>
		private object UnwrapHelper(object o)
		{
			return (o == null) ? null : Unwrap(o);
		}

		public int Count
		{
			get
			{
				return m_List.Count;
			}
		}

		public bool IsSynchronized
		{
			get
			{
				return m_List.IsSynchronized;
			}
		}

		public object SyncRoot
		{
			get
			{
				return m_List.SyncRoot;
			}
		}

		/// <summary>
		/// Adds a clone of each element through Add, so the read-only check applies and no wrapper
		/// is shared with coll. A read-only target throws at the first element, and an empty coll
		/// adds nothing without throwing.
		/// </summary>
		public void AddRange(CharacteristicList coll)
		{
			foreach (Characteristic el in coll)
			{
				Add((Characteristic)el.Clone());
			}
		}

		public void Clear()
		{
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
			m_List.Clear();
		}

		public bool IsFixedSize
		{
			get
			{
				return m_List.IsFixedSize;
			}
		}

		/// <summary>
		/// Reports the adapter's own flag, not the backing list's IsReadOnly.
		/// </summary>
		public bool IsReadOnly
		{
			get
			{
				return readOnly;
			}
		}
		
		public void RemoveAt(int index)
		{
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
			m_List.RemoveAt(index);
		}

		/// <summary>
		/// The getter wraps the stored item and the setter stores the unwrapped native object;
		/// index range checks are left to m_List.
		/// </summary>
		public Characteristic this[int index]
		{
			get
			{
				return (Characteristic)WrapHelper(m_List[index]);
			}
			set
			{
				if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
				
				m_List[index] = UnwrapHelper(value);
			}
		}

		/// <summary>
		/// Untyped enumeration uses WrappingEnumerator with the same Wrap delegate.
		/// </summary>
		IEnumerator IEnumerable.GetEnumerator()
		{
			return new WrappingEnumerator(m_List.GetEnumerator(), new WrapFunction(Wrap));
		}

		/// <summary>
		/// Clones each element in index order into a new NativeList and returns a new adapter with
		/// the same read-only flag. A null element throws NullReferenceException when Clone is
		/// called on it.
		/// </summary>
		public object Clone()
		{
			NativeList m_ListCopy = new NativeList();
			for (int i = 0; i < Count; i++)
			{
				m_ListCopy.Add(this[i].Clone());
			}
			return new CharacteristicList(m_ListCopy, readOnly);
		}
    } // CharacteristicList

	/// <summary>
	/// Forwards movement to the inner enumerator and wraps Current on every read, so two reads of
	/// Current for one native item give two wrapper objects.
	/// </summary>
	public class CharacteristicEnumerator : IEnumerator<Characteristic>
	{
		/// <summary>
		/// Delegate supplied by the creating list; the enumerator applies it without knowing the
		/// wrapping rules.
		/// </summary>
		private WrapFunction Wrap;
		private IEnumerator m_Enumerator = null;
		internal CharacteristicEnumerator(IEnumerator enumerator, WrapFunction wrap)
		{
			m_Enumerator = enumerator;
			Wrap = wrap;
		}

		protected object WrapHelper(object o)
		{
			return (o == null) ? null : Wrap(o);
		}

		public Characteristic Current
		{
			get
			{
				return (Characteristic)WrapHelper(m_Enumerator.Current);
			}
		}

		object IEnumerator.Current
		{
			get
			{
				return WrapHelper(m_Enumerator.Current);
			}
		}

		public bool MoveNext()
		{
			return m_Enumerator.MoveNext();
		}

		public void Reset()
		{
			m_Enumerator.Reset();
		}

		/// <summary>
		/// Only drops the inner enumerator reference without disposing it; later MoveNext, Reset or
		/// Current calls throw NullReferenceException.
		/// </summary>
		public void Dispose()
		{
			m_Enumerator = null;
		}
	}

	/// <summary>
	/// Wraps one native descriptor object in the same way Characteristic does. It exposes three
	/// read-only strings, and each NativeException is rethrown as IPWorksBLEException.
	/// </summary>
	[
		TypeConverter(typeof(ExpandableObjectConverter)),
	]
  public class Descriptor : ICloneable, IDisposable, ISerializableProperties
  {
    /// <summary>
    /// Stores the given native object as is, for use by DescriptorList.
    /// </summary>
    internal Descriptor(Descriptor2 obj)
    {
      this.obj = obj;
    }

    /// <summary>
    /// Returns the stored native object so lists can store and compare it.
    /// </summary>
    internal Descriptor2 Unwrap()
    {
      return obj;
    }

    private Descriptor2 obj = null;
    /// <summary>
    /// Creates a new native descriptor owned by this wrapper.
    /// </summary>
    public Descriptor()
    {
      obj = new Descriptor2();
    }

    [DefaultValue("")]public string Description
    {
      get
      {
        try
        {
          return obj.GetUuid();
        }
        catch(NativeException e)
        {
          throw new IPWorksBLEException(e);
        }
      }
    }

    [DefaultValue("")]public string Id
    {
      get
      {
        try
        {
          return obj.GetIdentifier();
        }
        catch(NativeException e)
        {
          throw new IPWorksBLEException(e);
        }
      }
    }

    [DefaultValue("")]public string Uuid
    {
      get
      {
        try
        {
          return obj.GetUuidUpper();
        }
        catch(NativeException e)
        {
          throw new IPWorksBLEException(e);
        }
      }
    }

    /// <summary>
    /// Disposes the native object if it is IDisposable, then clears the reference; repeated calls
    /// are harmless.
    /// </summary>
    public void Dispose()
    {
      if (obj != null && (object)obj is IDisposable)
      {
        ((IDisposable)(object)obj).Dispose();
      }
      obj = null;
    }

    /// <summary>
    /// Wraps the native clone in a new Descriptor; throws NullReferenceException after Dispose.
    /// </summary>
    public object Clone()
    {
      return new Descriptor((Descriptor2)obj.Clone());
    }
		/// <summary>
		/// Delegates to the native object, or returns an empty array when it lacks
		/// ISerializableProperties.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]public string[] GetDescriptiveProps()
		{
			if ((object)obj is ISerializableProperties) 
 				return ((ISerializableProperties)(object)obj).GetDescriptiveProps();
			else
				return new string[0];
    }

		/// <summary>
		/// Delegates to the native object, or returns false when it lacks ISerializableProperties.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]public bool GetShouldSerialize()
		{
			if ((object)obj is ISerializableProperties) 
 				return ((ISerializableProperties)(object)obj).GetShouldSerialize();
			else
				return false;
    }
	} // Descriptor

    /// <summary>
    /// Adapter over native descriptor objects with the same rules as CharacteristicList. It unwraps
    /// on the way in, wraps on the way out, passes null through, and blocks mutators when readOnly.
    /// </summary>
    public sealed class DescriptorList : ICloneable, IList, IList<Descriptor>
    {      
		private IList m_List = null;
		private bool readOnly = false;
		internal DescriptorList(IList list, bool readOnly)
		{
			m_List = list;
			this.readOnly = readOnly;
		}

		public void Add(Descriptor value)
		{
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
			m_List.Add(UnwrapHelper(value));
		}

		public bool Contains(Descriptor value)
		{
			return m_List.Contains(UnwrapHelper(value));
		}

		public int IndexOf(Descriptor value)
		{
			return m_List.IndexOf(UnwrapHelper(value));
		}

		public void Insert(int index, Descriptor value)
		{
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
			m_List.Insert(index, UnwrapHelper(value));
		}

		/// <summary>
		/// Returns the Contains result measured before removal, since IList.Remove does not report
		/// success.
		/// </summary>
		public bool Remove(Descriptor value)
		{
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");

			bool contains = m_List.Contains(UnwrapHelper(value));
			m_List.Remove(UnwrapHelper(value));
			return contains;
		}

		/// <summary>
		/// Stops at the end of the array without throwing, so items that do not fit are skipped.
		/// </summary>
		public void CopyTo(Descriptor[] array, int index)
		{
			IEnumerator enumerator = GetEnumerator();
			while (enumerator.MoveNext() && index < array.Length)
				array.SetValue(WrapHelper(enumerator.Current), index++);
		}

		public IEnumerator<Descriptor> GetEnumerator()
		{
			return new DescriptorEnumerator(m_List.GetEnumerator(), new WrapFunction(Wrap));
		}

		public int Add(object value)
		{
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");

			return m_List.Add(UnwrapHelper(value));
		}

		public bool Contains(object value)
		{
			return m_List.Contains(UnwrapHelper(value));
		}

		public int IndexOf(object value)
		{
			return m_List.IndexOf(UnwrapHelper(value));
		}

		public void Insert(int index, object value)
		{
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");

			m_List.Insert(index, UnwrapHelper(value));
		}

		object IList.this[int index]
		{
			get
			{
				return WrapHelper(m_List[index]);
			}
			set
			{
				if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");

				m_List[index] = UnwrapHelper(value);
			}
		}

		public void Remove(object value)
		{
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");

			m_List.Remove(UnwrapHelper(value));
		}

		public void CopyTo(Array array, int index)
		{
			IEnumerator enumerator = m_List.GetEnumerator();
			while (enumerator.MoveNext() && index < array.Length)
				array.SetValue(WrapHelper(enumerator.Current), index++);
		}
		
		/// <summary>
		/// Passes a Descriptor through; anything else must be a Descriptor2 and gets a new wrapper
		/// on every call.
		/// </summary>
		private static object Wrap(object o)
		{
			if (o is Descriptor)
				return o;
			else
				return new Descriptor((Descriptor2)o);
		}

		/// <summary>
		/// Passes a Descriptor2 through; anything else is cast to Descriptor, and a foreign type
		/// throws InvalidCastException.
		/// </summary>
		private static object Unwrap(object o)
		{
			if (o is Descriptor2)
				return o;
			else
				return ((Descriptor)o).Unwrap();
		}

		private object WrapHelper(object o)
		{
			return (o == null) ? null : Wrap(o);
		}

		private object UnwrapHelper(object o)
		{
			return (o == null) ? null : Unwrap(o);
		}

		public int Count
		{
			get
			{
				return m_List.Count;
			}
		}

		public bool IsSynchronized
		{
			get
			{
				return m_List.IsSynchronized;
			}
		}

		public object SyncRoot
		{
			get
			{
				return m_List.SyncRoot;
			}
		}

		/// <summary>
		/// Adds a clone of each element through the checked Add; a read-only target throws only if
		/// coll is non-empty.
		/// </summary>
		public void AddRange(DescriptorList coll)
		{
			foreach (Descriptor el in coll)
			{
				Add((Descriptor)el.Clone());
			}
		}

		public void Clear()
		{
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
			m_List.Clear();
		}

		public bool IsFixedSize
		{
			get
			{
				return m_List.IsFixedSize;
			}
		}

		public bool IsReadOnly
		{
			get
			{
				return readOnly;
			}
		}
		
		public void RemoveAt(int index)
		{
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
			m_List.RemoveAt(index);
		}

		public Descriptor this[int index]
		{
			get
			{
				return (Descriptor)WrapHelper(m_List[index]);
			}
			set
			{
				if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
				
				m_List[index] = UnwrapHelper(value);
			}
		}

		IEnumerator IEnumerable.GetEnumerator()
		{
			return new WrappingEnumerator(m_List.GetEnumerator(), new WrapFunction(Wrap));
		}

		/// <summary>
		/// Copies clones of every element into a new NativeList, keeping this list's read-only
		/// flag.
		/// </summary>
		public object Clone()
		{
			NativeList m_ListCopy = new NativeList();
			for (int i = 0; i < Count; i++)
			{
				m_ListCopy.Add(this[i].Clone());
			}
			return new DescriptorList(m_ListCopy, readOnly);
		}
    } // DescriptorList

	/// <summary>
	/// Typed enumerator for DescriptorList that wraps each item lazily through the supplied
	/// delegate.
	/// </summary>
	public class DescriptorEnumerator : IEnumerator<Descriptor>
	{
		private WrapFunction Wrap;
		private IEnumerator m_Enumerator = null;
		internal DescriptorEnumerator(IEnumerator enumerator, WrapFunction wrap)
		{
			m_Enumerator = enumerator;
			Wrap = wrap;
		}

		protected object WrapHelper(object o)
		{
			return (o == null) ? null : Wrap(o);
		}

		public Descriptor Current
		{
			get
			{
				return (Descriptor)WrapHelper(m_Enumerator.Current);
			}
		}

		object IEnumerator.Current
		{
			get
			{
				return WrapHelper(m_Enumerator.Current);
			}
		}

		public bool MoveNext()
		{
			return m_Enumerator.MoveNext();
		}

		public void Reset()
		{
			m_Enumerator.Reset();
		}

		/// <summary>
		/// Drops the inner reference only; the enumerator cannot be used afterwards.
		/// </summary>
		public void Dispose()
		{
			m_Enumerator = null;
		}
	}

	/// <summary>
	/// Wraps one native service object in the same pattern as Characteristic. IncludedSvcIds and
	/// ParentSvcIds each come back from the native object as a single string.
	/// </summary>
	[
		TypeConverter(typeof(ExpandableObjectConverter)),
	]
  public class Service : ICloneable, IDisposable, ISerializableProperties
  {
    /// <summary>
    /// Stores the given native object as is, for use by ServiceList.
    /// </summary>
    internal Service(Service2 obj)
    {
      this.obj = obj;
    }

    /// <summary>
    /// Returns the stored native object so lists can store and compare it.
    /// </summary>
    internal Service2 Unwrap()
    {
      return obj;
    }

    private Service2 obj = null;
    /// <summary>
    /// Creates a new native service owned by this wrapper.
    /// </summary>
    public Service()
    {
      obj = new Service2();
    }

    [DefaultValue("")]public string Description
    {
      get
      {
        try
        {
          return obj.GetUuid();
        }
        catch(NativeException e)
        {
          throw new IPWorksBLEException(e);
        }
      }
    }

    [DefaultValue("")]public string Id
    {
      get
      {
        try
        {
          return obj.GetIdentifier();
        }
        catch(NativeException e)
        {
          throw new IPWorksBLEException(e);
        }
      }
    }

    /// <summary>
    /// Returned exactly as GetIncludedServiceUuids gives it, without splitting.
    /// </summary>
    [DefaultValue("")]public string IncludedSvcIds
    {
      get
      {
        try
        {
          return obj.GetIncludedServiceUuids();
        }
        catch(NativeException e)
        {
          throw new IPWorksBLEException(e);
        }
      }
    }

    /// <summary>
    /// Returned exactly as GetParentServiceUuids gives it, without splitting.
    /// </summary>
    [DefaultValue("")]public string ParentSvcIds
    {
      get
      {
        try
        {
          return obj.GetParentServiceUuids();
        }
        catch(NativeException e)
        {
          throw new IPWorksBLEException(e);
        }
      }
    }

    [DefaultValue("")]public string Uuid
    {
      get
      {
        try
        {
          return obj.GetUuidUpper();
        }
        catch(NativeException e)
        {
          throw new IPWorksBLEException(e);
        }
      }
    }

    /// <summary>
    /// Disposes the native object if it is IDisposable, then clears the reference; repeated calls
    /// are harmless.
    /// </summary>
    public void Dispose()
    {
      if (obj != null && (object)obj is IDisposable)
      {
        ((IDisposable)(object)obj).Dispose();
      }
      obj = null;
    }

    /// <summary>
    /// Wraps the native clone in a new Service; throws NullReferenceException after Dispose.
    /// </summary>
    public object Clone()
    {
      return new Service((Service2)obj.Clone());
    }
		/// <summary>
		/// Delegates to the native object, or returns an empty array when it lacks
		/// ISerializableProperties.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]public string[] GetDescriptiveProps()
		{
			if ((object)obj is ISerializableProperties) 
 				return ((ISerializableProperties)(object)obj).GetDescriptiveProps();
			else
				return new string[0];
    }

		/// <summary>
		/// Delegates to the native object, or returns false when it lacks ISerializableProperties.
		/// </summary>
		[EditorBrowsable(EditorBrowsableState.Never)]public bool GetShouldSerialize()
		{
			if ((object)obj is ISerializableProperties) 
 				return ((ISerializableProperties)(object)obj).GetShouldSerialize();
			else
				return false;
    }
	} // Service

    /// <summary>
    /// Adapter over native service objects with the same wrap, unwrap, null and read-only rules as
    /// CharacteristicList.
    /// </summary>
    public sealed class ServiceList : ICloneable, IList, IList<Service>
    {      
		private IList m_List = null;
		private bool readOnly = false;
		internal ServiceList(IList list, bool readOnly)
		{
			m_List = list;
			this.readOnly = readOnly;
		}

		public void Add(Service value)
		{
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
			m_List.Add(UnwrapHelper(value));
		}

		public bool Contains(Service value)
		{
			return m_List.Contains(UnwrapHelper(value));
		}

		public int IndexOf(Service value)
		{
			return m_List.IndexOf(UnwrapHelper(value));
		}

		public void Insert(int index, Service value)
		{
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
			m_List.Insert(index, UnwrapHelper(value));
		}

		/// <summary>
		/// True only if the unwrapped service was present before the removal.
		/// </summary>
		public bool Remove(Service value)
		{
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");

			bool contains = m_List.Contains(UnwrapHelper(value));
			m_List.Remove(UnwrapHelper(value));
			return contains;
		}

		/// <summary>
		/// A full array ends the copy silently, so excess items are dropped.
		/// </summary>
		public void CopyTo(Service[] array, int index)
		{
			IEnumerator enumerator = GetEnumerator();
			while (enumerator.MoveNext() && index < array.Length)
				array.SetValue(WrapHelper(enumerator.Current), index++);
		}

		public IEnumerator<Service> GetEnumerator()
		{
			return new ServiceEnumerator(m_List.GetEnumerator(), new WrapFunction(Wrap));
		}

		public int Add(object value)
		{
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");

			return m_List.Add(UnwrapHelper(value));
		}

		public bool Contains(object value)
		{
			return m_List.Contains(UnwrapHelper(value));
		}

		public int IndexOf(object value)
		{
			return m_List.IndexOf(UnwrapHelper(value));
		}

		public void Insert(int index, object value)
		{
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");

			m_List.Insert(index, UnwrapHelper(value));
		}

		object IList.this[int index]
		{
			get
			{
				return WrapHelper(m_List[index]);
			}
			set
			{
				if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");

				m_List[index] = UnwrapHelper(value);
			}
		}

		public void Remove(object value)
		{
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");

			m_List.Remove(UnwrapHelper(value));
		}

		public void CopyTo(Array array, int index)
		{
			IEnumerator enumerator = m_List.GetEnumerator();
			while (enumerator.MoveNext() && index < array.Length)
				array.SetValue(WrapHelper(enumerator.Current), index++);
		}
		
		/// <summary>
		/// Passes a Service through; anything else must be a Service2 and is wrapped anew on each
		/// call.
		/// </summary>
		private static object Wrap(object o)
		{
			if (o is Service)
				return o;
			else
				return new Service((Service2)o);
		}

		/// <summary>
		/// Passes a Service2 through; anything else is cast to Service and throws
		/// InvalidCastException if it is a different type.
		/// </summary>
		private static object Unwrap(object o)
		{
			if (o is Service2)
				return o;
			else
				return ((Service)o).Unwrap();
		}

		private object WrapHelper(object o)
		{
			return (o == null) ? null : Wrap(o);
		}

		private object UnwrapHelper(object o)
		{
			return (o == null) ? null : Unwrap(o);
		}

		public int Count
		{
			get
			{
				return m_List.Count;
			}
		}

		public bool IsSynchronized
		{
			get
			{
				return m_List.IsSynchronized;
			}
		}

		public object SyncRoot
		{
			get
			{
				return m_List.SyncRoot;
			}
		}

		/// <summary>
		/// Clones each element of coll into this list through Add, so the read-only check runs once
		/// per element.
		/// </summary>
		public void AddRange(ServiceList coll)
		{
			foreach (Service el in coll)
			{
				Add((Service)el.Clone());
			}
		}

		public void Clear()
		{
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
			m_List.Clear();
		}

		public bool IsFixedSize
		{
			get
			{
				return m_List.IsFixedSize;
			}
		}

		public bool IsReadOnly
		{
			get
			{
				return readOnly;
			}
		}
		
		public void RemoveAt(int index)
		{
			if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
			m_List.RemoveAt(index);
		}

		public Service this[int index]
		{
			get
			{
				return (Service)WrapHelper(m_List[index]);
			}
			set
			{
				if (readOnly) throw new NotSupportedException("Operation prohibited: list is read-only.");
				
				m_List[index] = UnwrapHelper(value);
			}
		}

		IEnumerator IEnumerable.GetEnumerator()
		{
			return new WrappingEnumerator(m_List.GetEnumerator(), new WrapFunction(Wrap));
		}

		/// <summary>
		/// Copies clones of every element into a new NativeList, keeping the read-only flag.
		/// </summary>
		public object Clone()
		{
			NativeList m_ListCopy = new NativeList();
			for (int i = 0; i < Count; i++)
			{
				m_ListCopy.Add(this[i].Clone());
			}
			return new ServiceList(m_ListCopy, readOnly);
		}
    } // ServiceList

	/// <summary>
	/// Typed enumerator for ServiceList that applies the list's Wrap delegate to each item when
	/// Current is read.
	/// </summary>
	public class ServiceEnumerator : IEnumerator<Service>
	{
		private WrapFunction Wrap;
		private IEnumerator m_Enumerator = null;
		internal ServiceEnumerator(IEnumerator enumerator, WrapFunction wrap)
		{
			m_Enumerator = enumerator;
			Wrap = wrap;
		}

		protected object WrapHelper(object o)
		{
			return (o == null) ? null : Wrap(o);
		}

		public Service Current
		{
			get
			{
				return (Service)WrapHelper(m_Enumerator.Current);
			}
		}

		object IEnumerator.Current
		{
			get
			{
				return WrapHelper(m_Enumerator.Current);
			}
		}

		public bool MoveNext()
		{
			return m_Enumerator.MoveNext();
		}

		public void Reset()
		{
			m_Enumerator.Reset();
		}

		/// <summary>
		/// Drops the inner reference only; the enumerator cannot be used afterwards.
		/// </summary>
		public void Dispose()
		{
			m_Enumerator = null;
		}
	}

}
#pragma warning disable 1591

namespace nsoftware.IPWorksBLE {
  /// <summary>
  /// Exception raised by the wrappers. Code is -1 unless the exception was built from a
  /// BleException, and Code survives serialization through the "code" entry.
  /// </summary>
  [Serializable]
  public class IPWorksBLEException : SystemException
  {
    /// <summary>
    /// -1 marks an exception that did not come from a BleException.
    /// </summary>
    private int code = -1;
    /// <summary>
    /// Restores the code that GetObjectData wrote; if the "code" entry is missing,
    /// SerializationInfo.GetValue throws SerializationException.
    /// </summary>
    protected IPWorksBLEException (System.Runtime.Serialization.SerializationInfo si, System.Runtime.Serialization.StreamingContext sc) : base(si, sc)
    {
      code = (int)si.GetValue("code", typeof(int));
    }

    [System.Security.SecurityCritical]
    public override void GetObjectData(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
    {
      // Base data is written first, then the code is added under the same name the serialization
      // constructor reads.
      base.GetObjectData(info, context);
      info.AddValue("code", code);
    }

    /// <summary>
    /// Skips every BleException layer in the InnerException chain. BleException, then BleException,
    /// then IOException yields the IOException, while a chain made only of BleExceptions yields
    /// null.
    /// </summary>
    private static Exception GetOriginalException(Exception e)
    {
      while (e != null && e is BleException)
        e = e.InnerException;
        
      return e;
    }
    
    public IPWorksBLEException()
    {
    }

    public IPWorksBLEException(string msg)
      : this(msg, null)
    {
    }

    /// <summary>
    /// Takes the message from ErrorMessage, then defers to the (string, Exception) constructor for
    /// the code and the inner exception.
    /// </summary>
    internal IPWorksBLEException(BleException e) : this(e.ErrorMessage(), e)
    {
    }

    /// <summary>
    /// The inner exception skips BleException layers, while Code comes from the outermost
    /// BleException passed in. A plain InvalidOperationException instead becomes the inner
    /// exception and leaves Code at -1.
    /// </summary>
    public IPWorksBLEException(string msg, Exception e)
      : base(msg, GetOriginalException(e))
    {
      if (e != null && e is BleException)
      {
        this.code = ((BleException)e).ErrorCode();
      }
    }

    public int Code
    {
      get { return this.code; }
    }
  }

}
#pragma warning restore 1591
