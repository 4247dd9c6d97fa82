/*
 * Wraps a ServiceInfo object behind read-only properties. Through ServiceList and
 * ServiceEnumerator, an inner IList of ServiceInfo objects can be used as IList<Service>. Every
 * getter forwards one call and rethrows BleException as IPWorksBLEException. ServiceList unwraps
 * values before they reach the inner list and wraps each entry anew when it is read or enumerated,
 * so wrappers are short-lived views that share the stored ServiceInfo.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Collections;
using nsoftware.IPWorksBLE.Cryptography;
namespace nsoftware.IPWorksBLE {
  /// <summary>
  /// Holds only obj. TypeConverter lets property grids expand a Service into its properties, and
  /// GetDescriptiveProps and GetShouldSerialize pass their questions on to obj.
  /// </summary>
  [TypeConverter(typeof(ExpandableObjectConverter))]
  public class Service : System.ICloneable, IDisposable, IDescriptiveProperties {
    private global::nsoftware.IPWorksBLE.Cryptography.ServiceInfo obj = null;
    public Service() {
      obj = new global::nsoftware.IPWorksBLE.Cryptography.ServiceInfo();
    }

    /// <summary>
    /// Uses the given ServiceInfo by reference; ServiceList.Wrap builds its views with this
    /// constructor.
    /// </summary>
    internal Service(global::nsoftware.IPWorksBLE.Cryptography.ServiceInfo obj) {
      this.obj = obj;
    }

    internal global::nsoftware.IPWorksBLE.Cryptography.ServiceInfo Unwrap() {
      return obj;
    }

    [DefaultValue("")]
    public string Description {
      get {
        try {
          return obj.q();
        }
        catch(global::nsoftware.IPWorksBLE.Cryptography.BleException e) {
          throw new IPWorksBLEException(e);
        }
      }
    }

    [DefaultValue("")]
    public string Id {
      get {
        try {
          return obj.r();
        }
        catch(global::nsoftware.IPWorksBLE.Cryptography.BleException e) {
          throw new IPWorksBLEException(e);
        }
      }
    }

    /// <summary>
    /// IncludedSvcIds and ParentSvcIds come back as single strings, exactly as obj.i() and obj.b()
    /// return them; no splitting happens here.
    /// </summary>
    [DefaultValue("")]
    public string IncludedSvcIds {
      get {
        try {
          return obj.i();
        }
        catch(global::nsoftware.IPWorksBLE.Cryptography.BleException e) {
          throw new IPWorksBLEException(e);
        }
      }
    }

    [DefaultValue("")]
    public string ParentSvcIds {
      get {
        try {
          return obj.b();
        }
        catch(global::nsoftware.IPWorksBLE.Cryptography.BleException e) {
          throw new IPWorksBLEException(e);
        }
      }
    }

    [DefaultValue("")]
    public string Uuid {
      get {
        try {
          return obj.k();
        }
        catch(global::nsoftware.IPWorksBLE.Cryptography.BleException e) {
          throw new IPWorksBLEException(e);
        }
      }
    }
    /// <summary>
    /// Disposes the inner object if it implements IDisposable and then drops it. A Service read
    /// from a ServiceList shares that object with the list.
    /// </summary>
    public void Dispose() {
      if (obj != null && obj is IDisposable) {
        ((IDisposable)obj).Dispose();
      }
      obj = null;
    }
    /// <summary>
    /// Builds a new wrapper around obj.A(), cast to ServiceInfo; after Dispose obj is null and this
    /// throws.
    /// </summary>
    public System.Object Clone() {
      return new Service((global::nsoftware.IPWorksBLE.Cryptography.ServiceInfo)obj.A());
    }
    /// <summary>
    /// Returns a new empty array when obj lacks the Cryptography IDescriptiveProperties.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public string[] GetDescriptiveProps() {
      if (obj is global::nsoftware.IPWorksBLE.Cryptography.IDescriptiveProperties)
        return ((global::nsoftware.IPWorksBLE.Cryptography.IDescriptiveProperties)obj).GetDescriptiveProps();
      return new string[0];
    }

    /// <summary>
    /// Returns false in the same case.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public bool GetShouldSerialize() {
      if (obj is global::nsoftware.IPWorksBLE.Cryptography.IDescriptiveProperties)
        return ((global::nsoftware.IPWorksBLE.Cryptography.IDescriptiveProperties)obj).GetShouldSerialize();
      return false;
    }
  }
  /// <summary>
  /// Typed IList over an IList of ServiceInfo objects. Every mutating member throws
  /// NotSupportedException when the constructor's readOnly flag is set.
  /// </summary>
  public sealed class ServiceList : System.ICloneable, IList<Service>, IList {
    private IList m_List = null;
    private bool readOnly = false;
    internal ServiceList(IList list, bool readOnly) {
      m_List = list;
      this.readOnly = readOnly;
    }

    public void Add(Service value) {
      if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Add(UnwrapHelper(value));
    }

    /// <summary>
    /// Looks up the unwrapped ServiceInfo, so equality is decided by m_List on the inner objects,
    /// not on the short-lived wrappers.
    /// </summary>
    public bool Contains(Service value) {
      return m_List.Contains(UnwrapHelper(value));
    }

    public int IndexOf(Service value) {
      return m_List.IndexOf(UnwrapHelper(value));
    }

    public void Insert(int index, Service value) {
      if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Insert(index, UnwrapHelper(value));
    }

    /// <summary>
    /// Returns whether the value was present before removal, taken from Contains, because
    /// IList.Remove returns void.
    /// </summary>
    public bool Remove(Service value) {
      if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
      bool result = m_List.Contains(UnwrapHelper(value));
      m_List.Remove(UnwrapHelper(value));
      return result;
    }

    /// <summary>
    /// Copies items until the list ends or index reaches array.Length, with no exception for a
    /// short array; a negative index fails inside SetValue.
    /// </summary>
    public void CopyTo(Service[] array, int index) {
      IEnumerator enumerator = GetEnumerator();
      while (enumerator.MoveNext() && index < array.Length)
        array.SetValue(WrapHelper(enumerator.Current), index++);
    }

    public IEnumerator<Service> GetEnumerator() {
      return new ServiceEnumerator(m_List.GetEnumerator(), new global::nsoftware.IPWorksBLE.Cryptography.ObjectWrapper(ServiceList.Wrap));
    }

    public int Add(object value) {
      if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
      return m_List.Add(UnwrapHelper(value));
    }

    public bool Contains(object value) {
      return m_List.Contains(UnwrapHelper(value));
    }

    public int IndexOf(object value) {
      return m_List.IndexOf(UnwrapHelper(value));
    }

    public void Insert(int index, object value) {
      if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Insert(index, UnwrapHelper(value));
    }

    /// <summary>
    /// Non-generic access point. Setting a value that is neither a Service nor a ServiceInfo fails
    /// the cast in Unwrap.
    /// </summary>
    object IList.this[int index] {
      get {
        return WrapHelper(m_List[index]);
      }
      set {
        if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
        m_List[index] = UnwrapHelper(value);
      }
    }

    public void Remove(object value) {
      if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Remove(UnwrapHelper(value));
    }

    public void CopyTo(Array array, int index) {
      IEnumerator enumerator = m_List.GetEnumerator();
      while (enumerator.MoveNext() && index < array.Length)
        array.SetValue(WrapHelper(enumerator.Current), index++);
    }

    /// <summary>
    /// Entries may already be Service objects, which are returned unchanged; ServiceInfo entries
    /// get a new wrapper.
    /// </summary>
    private static object Wrap(object o) {
      if (o is Service)
        return o;
      return new Service((global::nsoftware.IPWorksBLE.Cryptography.ServiceInfo)o);
    }

    private static object Unwrap(object o) {
      if (o is global::nsoftware.IPWorksBLE.Cryptography.ServiceInfo)
        return o;
      return ((Service)o).Unwrap();
    }

    /// <summary>
    /// Null passes through without calling Wrap or Unwrap.
    /// </summary>
    private object WrapHelper(object o) {
      return o == null ? null : Wrap(o);
    }

    private object UnwrapHelper(object o) {
      return o == null ? null : Unwrap(o);
    }

    public int Count { get { return m_List.Count; } }
    public bool IsSynchronized { get { return m_List.IsSynchronized; } }
    public object SyncRoot { get { return m_List.SyncRoot; } }

    /// <summary>
    /// Each item is cloned before it is added, so the new entries do not share inner objects with
    /// coll.
    /// </summary>
    public void AddRange(ServiceList coll) {
      foreach (Service item in coll) {
        Add((Service)item.Clone());
      }
    }

    public void Clear() {
      if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Clear();
    }

    public bool IsFixedSize { get { return m_List.IsFixedSize; } }

    /// <summary>
    /// Only the constructor flag is reported; m_List's own read-only state is not consulted.
    /// </summary>
    public bool IsReadOnly { get { return readOnly; } }
    public void RemoveAt(int index) {
      if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
      m_List.RemoveAt(index);
    }

    public Service this[int index] {
      get {
        return (Service)WrapHelper(m_List[index]);
      }

      set {
        if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
        m_List[index] = UnwrapHelper(value);
      }
    }

    IEnumerator global::System.Collections.IEnumerable.GetEnumerator() {
      return new global::nsoftware.IPWorksBLE.Cryptography.WrappingEnumerator2(m_List.GetEnumerator(), new global::nsoftware.IPWorksBLE.Cryptography.ObjectWrapper(ServiceList.Wrap));
    }

    /// <summary>
    /// Clones each element through Service.Clone and stores the unwrapped copies in a new
    /// ObjectList with the same readOnly flag.
    /// </summary>
    public object Clone() {
      global::nsoftware.IPWorksBLE.Cryptography.ObjectList clone = new global::nsoftware.IPWorksBLE.Cryptography.ObjectList();
      for (int i = 0; i < this.Count; i++) {
        clone.Add(UnwrapHelper(this[i].Clone()));
      }
      return new ServiceList(clone, readOnly);
    }
  }
  /// <summary>
  /// Wraps each inner enumerator item with the delegate given by ServiceList.
  /// </summary>
  public class ServiceEnumerator: IEnumerator<Service>, System.IDisposable {
    private IEnumerator m_Enumerator = null;
    private global::nsoftware.IPWorksBLE.Cryptography.ObjectWrapper Wrap;

    internal ServiceEnumerator(IEnumerator enumerator, global::nsoftware.IPWorksBLE.Cryptography.ObjectWrapper wrap) {
      m_Enumerator = enumerator;
      Wrap = wrap;
    }

    protected object WrapHelper(object o) {
      return o == null ? null : Wrap(o);
    }

    /// <summary>
    /// Every access builds a new Service, even for the same position.
    /// </summary>
    public Service Current {
      get {
        return (Service)WrapHelper(m_Enumerator.Current);
      }
    }

    object IEnumerator.Current {
      get {
        return WrapHelper(m_Enumerator.Current);
      }
    }

    public bool MoveNext() {
      return m_Enumerator.MoveNext();
    }

    public void Reset() {
      m_Enumerator.Reset();
    }

    /// <summary>
    /// Clears the field only; the inner enumerator is not disposed, and further calls dereference
    /// null.
    /// </summary>
    public void Dispose() {
      m_Enumerator = null;
    }
  }
}
