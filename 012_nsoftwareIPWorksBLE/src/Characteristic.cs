/*
 * Wraps a CharacteristicInfo object behind a public property surface. It also presents an inner
 * IList of CharacteristicInfo objects as Characteristic values through CharacteristicList and
 * CharacteristicEnumerator. Every property forwards to one call on the wrapped object and rethrows
 * BleException as IPWorksBLEException. The list unwraps values on the way in and wraps them on the
 * way out, so the inner list keeps info objects while callers only see Characteristic. Each read
 * builds a fresh wrapper, so two reads of one slot give distinct objects that share the same inner
 * object.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Collections;
using nsoftware.IPWorksBLE.Cryptography;
namespace nsoftware.IPWorksBLE {
  /// <summary>
  /// ExpandableObjectConverter lets a property grid show a Characteristic as an expandable node
  /// listing these properties.
  /// </summary>
  [TypeConverter(typeof(ExpandableObjectConverter))]
  public class Characteristic : System.ICloneable, IDisposable, IDescriptiveProperties {
    /// <summary>
    /// The only state of the wrapper; every member reads or writes through it, and Dispose sets it
    /// to null.
    /// </summary>
    private global::nsoftware.IPWorksBLE.Cryptography.CharacteristicInfo obj = null;
    /// <summary>
    /// Starts from a new inner object, unlike the internal constructor, which adopts an existing
    /// one.
    /// </summary>
    public Characteristic() {
      obj = new global::nsoftware.IPWorksBLE.Cryptography.CharacteristicInfo();
    }

    /// <summary>
    /// Adopts the given object without copying it, so changes made through this wrapper are seen by
    /// every other holder of the same inner object, including the list that produced it.
    /// </summary>
    internal Characteristic(global::nsoftware.IPWorksBLE.Cryptography.CharacteristicInfo obj) {
      this.obj = obj;
    }

    /// <summary>
    /// Returns the same inner object; CharacteristicList.Unwrap uses it so the inner list stores
    /// info objects rather than wrappers.
    /// </summary>
    internal global::nsoftware.IPWorksBLE.Cryptography.CharacteristicInfo Unwrap() {
      return obj;
    }

    /// <summary>
    /// Returns whatever byte array obj.S() returns. Only BleException is translated; any other
    /// exception, including a NullReferenceException after Dispose, passes through unchanged.
    /// </summary>
    public byte[] CachedValueB {
      get {
        try {
          return obj.S();
        }
        catch(global::nsoftware.IPWorksBLE.Cryptography.BleException e) {
          throw new IPWorksBLEException(e);
        }
      }
    }

    /// <summary>
    /// Passes the same bytes as CachedValueB, together with obj.t(), to ValueConverter.G, so the
    /// byte form and the string form come from one underlying value.
    /// </summary>
    public string CachedValue {
      get {
        try {
          return global::nsoftware.IPWorksBLE.Cryptography.ValueConverter.G(obj.S(), obj.t());
        }
        catch(global::nsoftware.IPWorksBLE.Cryptography.BleException e) {
          throw new IPWorksBLEException(e);
        }
      }
    }

    /// <summary>
    /// DefaultValue attributes only tell designers and serializers which value counts as the
    /// default; they never set the value, which always comes from obj.
    /// </summary>
    [DefaultValue(false)]
    public bool CanSubscribe {
      get {
        try {
          return obj.H();
        }
        catch(global::nsoftware.IPWorksBLE.Cryptography.BleException e) {
          throw new IPWorksBLEException(e);
        }
      }
    }

    [DefaultValue("")]
    public string Description {
      get {
        try {
          return obj.Y();
        }
        catch(global::nsoftware.IPWorksBLE.Cryptography.BleException e) {
          throw new IPWorksBLEException(e);
        }
      }
    }

    [DefaultValue(0)]
    public int Flags {
      get {
        try {
          return obj.V();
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
          return obj.l();
        }
        catch(global::nsoftware.IPWorksBLE.Cryptography.BleException e) {
          throw new IPWorksBLEException(e);
        }
      }
    }

    /// <summary>
    /// Subscribed, UserDescription and ValueFormatIndex are the only writable properties; their
    /// setters forward the value and wrap BleException the same way the getters do.
    /// </summary>
    [DefaultValue(false)]
    public bool Subscribed {
      get {
        try {
          return obj.j();
        }
        catch(global::nsoftware.IPWorksBLE.Cryptography.BleException e) {
          throw new IPWorksBLEException(e);
        }
      }
      set {
        try {
          obj.G(value);
        }
        catch(global::nsoftware.IPWorksBLE.Cryptography.BleException e) {
          throw new IPWorksBLEException(e);
        }
      }
    }

    [DefaultValue("")]
    public string UserDescription {
      get {
        try {
          return obj.d();
        }
        catch(global::nsoftware.IPWorksBLE.Cryptography.BleException e) {
          throw new IPWorksBLEException(e);
        }
      }
      set {
        try {
          obj.k(value);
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
          return obj.x();
        }
        catch(global::nsoftware.IPWorksBLE.Cryptography.BleException e) {
          throw new IPWorksBLEException(e);
        }
      }
    }

    /// <summary>
    /// The declared default of -1 here and on ValueFormatIndex differs from the 0 used by Flags and
    /// ValueFormatCount, so a designer treats -1, not 0, as unchanged for these two.
    /// </summary>
    [DefaultValue(-1)]
    public int ValueExponent {
      get {
        try {
          return obj.G();
        }
        catch(global::nsoftware.IPWorksBLE.Cryptography.BleException e) {
          throw new IPWorksBLEException(e);
        }
      }
    }

    /// <summary>
    /// The int from obj.w() is cast straight to ValueFormats with no range check, so a number with
    /// no named member still comes back as a ValueFormats value.
    /// </summary>
    [DefaultValue(ValueFormats.vfUndefined)]
    public ValueFormats ValueFormat {
      get {
        try {
          return (ValueFormats)obj.w();
        }
        catch(global::nsoftware.IPWorksBLE.Cryptography.BleException e) {
          throw new IPWorksBLEException(e);
        }
      }
    }

    [DefaultValue(0)]
    public int ValueFormatCount {
      get {
        try {
          return obj.A();
        }
        catch(global::nsoftware.IPWorksBLE.Cryptography.BleException e) {
          throw new IPWorksBLEException(e);
        }
      }
    }

    /// <summary>
    /// Reads go through q() and writes through p(value); no check against ValueFormatCount is made
    /// here.
    /// </summary>
    [DefaultValue(-1)]
    public int ValueFormatIndex {
      get {
        try {
          return obj.q();
        }
        catch(global::nsoftware.IPWorksBLE.Cryptography.BleException e) {
          throw new IPWorksBLEException(e);
        }
      }
      set {
        try {
          obj.p(value);
        }
        catch(global::nsoftware.IPWorksBLE.Cryptography.BleException e) {
          throw new IPWorksBLEException(e);
        }
      }
    }

    [DefaultValue("")]
    public string ValueUnit {
      get {
        try {
          return obj.f();
        }
        catch(global::nsoftware.IPWorksBLE.Cryptography.BleException e) {
          throw new IPWorksBLEException(e);
        }
      }
    }
    /// <summary>
    /// Disposes the inner object only if it implements IDisposable, then drops the reference. A
    /// wrapper taken from a list shares its inner object with that list, so disposing the wrapper
    /// also disposes the object the list still holds.
    /// </summary>
    public void Dispose() {
      if (obj != null && obj is IDisposable) {
        ((IDisposable)obj).Dispose();
      }
      obj = null;
    }
    /// <summary>
    /// Builds a new wrapper around the object returned by obj.Ul(), cast to CharacteristicInfo. The
    /// cast throws if that call returns another type, and calling Clone after Dispose dereferences
    /// null.
    /// </summary>
    public System.Object Clone() {
      return new Characteristic((global::nsoftware.IPWorksBLE.Cryptography.CharacteristicInfo)obj.Ul());
    }
    /// <summary>
    /// Hidden from IntelliSense. Returns the inner object's descriptive property names when it
    /// implements the Cryptography IDescriptiveProperties, otherwise a new empty array.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public string[] GetDescriptiveProps() {
      if (obj is global::nsoftware.IPWorksBLE.Cryptography.IDescriptiveProperties)
        return ((global::nsoftware.IPWorksBLE.Cryptography.IDescriptiveProperties)obj).GetDescriptiveProps();
      return new string[0];
    }

    /// <summary>
    /// Uses the same delegation as GetDescriptiveProps, falling back to false when the inner object
    /// lacks the interface.
    /// </summary>
    [EditorBrowsable(EditorBrowsableState.Never)]
    public bool GetShouldSerialize() {
      if (obj is global::nsoftware.IPWorksBLE.Cryptography.IDescriptiveProperties)
        return ((global::nsoftware.IPWorksBLE.Cryptography.IDescriptiveProperties)obj).GetShouldSerialize();
      return false;
    }
  }
  /// <summary>
  /// Adapts an IList of CharacteristicInfo objects to IList&lt;Characteristic&gt;. The readOnly
  /// flag is fixed at construction, and every mutating member checks it first and throws
  /// NotSupportedException. Reads, Contains, IndexOf and enumeration work either way.
  /// </summary>
  public sealed class CharacteristicList : System.ICloneable, IList<Characteristic>, IList {
    private IList m_List = null;
    private bool readOnly = false;
    internal CharacteristicList(IList list, bool readOnly) {
      m_List = list;
      this.readOnly = readOnly;
    }

    public void Add(Characteristic value) {
      if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Add(UnwrapHelper(value));
    }

    /// <summary>
    /// Compares by the unwrapped inner object, so a different wrapper around a stored inner object
    /// is still found, provided m_List treats the inner objects as equal.
    /// </summary>
    public bool Contains(Characteristic value) {
      return m_List.Contains(UnwrapHelper(value));
    }

    public int IndexOf(Characteristic value) {
      return m_List.IndexOf(UnwrapHelper(value));
    }

    public void Insert(int index, Characteristic value) {
      if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Insert(index, UnwrapHelper(value));
    }

    /// <summary>
    /// Checks Contains before removing because IList.Remove returns nothing; the result tells
    /// whether anything was there. Only the first matching entry is removed.
    /// </summary>
    public bool Remove(Characteristic value) {
      if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
      bool result = m_List.Contains(UnwrapHelper(value));
      m_List.Remove(UnwrapHelper(value));
      return result;
    }

    /// <summary>
    /// Copies until the source or the array runs out, silently dropping extra items instead of
    /// throwing. Items from GetEnumerator are already wrappers, and Wrap returns a Characteristic
    /// unchanged, so nothing is wrapped twice. Example: with 5 items, array length 4 and index 2,
    /// two items land in slots 2 and 3.
    /// </summary>
    public void CopyTo(Characteristic[] array, int index) {
      IEnumerator enumerator = GetEnumerator();
      while (enumerator.MoveNext() && index < array.Length)
        array.SetValue(WrapHelper(enumerator.Current), index++);
    }

    /// <summary>
    /// Wraps lazily: each read of Current builds a new Characteristic through Wrap, and no wrapper
    /// list is kept.
    /// </summary>
    public IEnumerator<Characteristic> GetEnumerator() {
      return new CharacteristicEnumerator(m_List.GetEnumerator(), new global::nsoftware.IPWorksBLE.Cryptography.ObjectWrapper(CharacteristicList.Wrap));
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
    /// Non-generic indexer for IList callers. Setting a value that is neither a Characteristic nor
    /// a CharacteristicInfo throws InvalidCastException inside Unwrap.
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

    /// <summary>
    /// Unlike the typed overload, this enumerates m_List directly and wraps each entry itself; the
    /// same stop-when-full rule applies.
    /// </summary>
    public void CopyTo(Array array, int index) {
      IEnumerator enumerator = m_List.GetEnumerator();
      while (enumerator.MoveNext() && index < array.Length)
        array.SetValue(WrapHelper(enumerator.Current), index++);
    }

    /// <summary>
    /// Accepts both wrappers and raw info objects because the inner list may hold either; any other
    /// type throws InvalidCastException at the cast.
    /// </summary>
    private static object Wrap(object o) {
      if (o is Characteristic)
        return o;
      return new Characteristic((global::nsoftware.IPWorksBLE.Cryptography.CharacteristicInfo)o);
    }

    /// <summary>
    /// Mirror of Wrap: passes info objects through and takes the inner object out of a
    /// Characteristic.
    /// </summary>
    private static object Unwrap(object o) {
      if (o is global::nsoftware.IPWorksBLE.Cryptography.CharacteristicInfo)
        return o;
      return ((Characteristic)o).Unwrap();
    }

    /// <summary>
    /// Null stays null in both directions, so null entries pass through without reaching Wrap or
    /// Unwrap.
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
    /// Adds a clone of each item, so the two lists do not share inner objects afterwards. On a
    /// read-only list the first Add throws before anything is added.
    /// </summary>
    public void AddRange(CharacteristicList coll) {
      foreach (Characteristic item in coll) {
        Add((Characteristic)item.Clone());
      }
    }

    public void Clear() {
      if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
      m_List.Clear();
    }

    public bool IsFixedSize { get { return m_List.IsFixedSize; } }

    /// <summary>
    /// Reports only the flag given at construction, not m_List.IsReadOnly; when the flag is false,
    /// m_List's own behavior decides whether a mutation succeeds.
    /// </summary>
    public bool IsReadOnly { get { return readOnly; } }
    public void RemoveAt(int index) {
      if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
      m_List.RemoveAt(index);
    }

    public Characteristic this[int index] {
      get {
        return (Characteristic)WrapHelper(m_List[index]);
      }

      set {
        if (readOnly) throw new System.NotSupportedException("Operation prohibited: list is read-only.");
        m_List[index] = UnwrapHelper(value);
      }
    }

    IEnumerator global::System.Collections.IEnumerable.GetEnumerator() {
      return new global::nsoftware.IPWorksBLE.Cryptography.WrappingEnumerator2(m_List.GetEnumerator(), new global::nsoftware.IPWorksBLE.Cryptography.ObjectWrapper(CharacteristicList.Wrap));
    }

    /// <summary>
    /// Builds a new ObjectList of cloned inner objects and keeps the readOnly flag, so a clone of a
    /// read-only list is read-only too. A null entry makes this[i].Clone() throw
    /// NullReferenceException.
    /// </summary>
    public object Clone() {
      global::nsoftware.IPWorksBLE.Cryptography.ObjectList clone = new global::nsoftware.IPWorksBLE.Cryptography.ObjectList();
      for (int i = 0; i < this.Count; i++) {
        clone.Add(UnwrapHelper(this[i].Clone()));
      }
      return new CharacteristicList(clone, readOnly);
    }
  }
  /// <summary>
  /// Adapts a non-generic enumerator to IEnumerator&lt;Characteristic&gt; using the Wrap delegate
  /// supplied by the list.
  /// </summary>
  public class CharacteristicEnumerator: IEnumerator<Characteristic>, System.IDisposable {
    private IEnumerator m_Enumerator = null;
    private global::nsoftware.IPWorksBLE.Cryptography.ObjectWrapper Wrap;

    internal CharacteristicEnumerator(IEnumerator enumerator, global::nsoftware.IPWorksBLE.Cryptography.ObjectWrapper wrap) {
      m_Enumerator = enumerator;
      Wrap = wrap;
    }

    protected object WrapHelper(object o) {
      return o == null ? null : Wrap(o);
    }

    /// <summary>
    /// Each read wraps again, so two reads of Current at the same position return different wrapper
    /// objects.
    /// </summary>
    public Characteristic Current {
      get {
        return (Characteristic)WrapHelper(m_Enumerator.Current);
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

    /// <summary>
    /// Forwards to the inner enumerator; whether Reset is supported depends on m_List's enumerator.
    /// </summary>
    public void Reset() {
      m_Enumerator.Reset();
    }

    /// <summary>
    /// Drops the reference without disposing the inner enumerator; any later MoveNext, Reset or
    /// Current dereferences null.
    /// </summary>
    public void Dispose() {
      m_Enumerator = null;
    }
  }
}
