using System;
using System.Collections;
using System.Collections.Specialized;
using System.Runtime.Serialization;
using System.Runtime.InteropServices;

namespace Galtarix.ACIS.ACISInterface
{
    /// <summary>
    /// Interface to hold a collection of miscellaneous properties
    /// </summary>
	[System.Runtime.InteropServices.Guid("FCA428D8-5DAB-4509-BD90-BA9D0F5D3F26")]
	[System.Runtime.InteropServices.InterfaceType(ComInterfaceType.InterfaceIsDual)]
	public interface IACIProperties
	{
        /// <summary>
        /// All of the keys that store data
        /// </summary>
        ICollection Keys { get; }

        /// <summary>
        /// Gets data stored with the specified key.
        /// </summary>
        /// <param name="strKey">The data's Key</param>
        object this[string strKey] { get; }

        /// <summary>
        /// Gets name of key at specified index point
        /// </summary>
        /// <param name="nIndex">The index</param>
        /// <returns>The key name</returns>
		string GetKey(int nIndex);

        /// <summary>
        /// Retrieves the object by index
        /// </summary>
        /// <param name="nIndex">The index</param>
        /// <returns>The object</returns>
        object GetValue(int nIndex);

        /// <summary>
        /// Adds a null value
        /// </summary>
        /// <param name="strKey"></param>
        void AddNull(string strKey);

        /// <summary>
        /// Adds a string
        /// </summary>
        /// <param name="strKey"></param>
        /// <param name="strValue"></param>
        void AddString(string strKey, string strValue);

        /// <summary>
        /// Adds an integer
        /// </summary>
        /// <param name="strKey"></param>
        void AddInt32(string strKey, int nValue);

        /// <summary>
        /// Adds a bytearray
        /// </summary>
        /// <param name="strKey"></param>
        /// <param name="byValueArray"></param>
        void AddByteArray(string strKey, byte[] byValueArray);

        /// <summary>
        /// Adds a DateTime.
        /// </summary>
        /// <param name="strKey"></param>
        /// <param name="dtmValue"></param>
        void AddDateTime(string strKey, DateTime dtmValue);

        /// <summary>
        /// Adds an ACIProperties object
        /// </summary>
        /// <param name="strKey"></param>
		void AddAciProperties(string strKey, IACIProperties oValue);

        /// <summary>
        /// Number of items in this ACIProperties
        /// </summary>
        int Count { get; }

        /// <summary>
        /// Clears the object
        /// </summary>
        void Clear();

        /// <summary>
        /// Does this ACIProperties object contain a key with the object key?
        /// </summary>
        /// <param name="strKey">the Key value</param>
        /// <returns></returns>
        bool ContainsKey(string strKey);

        /// <summary>
        /// Removes data stored with the key value
        /// </summary>
        /// <param name="strKey"></param>
        void Remove(string strKey);
	}

    /// <summary>
    /// This object holds a collection of miscellaneous object properties.
    /// </summary>
	[Serializable, System.Runtime.InteropServices.Guid("F2B9F2C2-6A9D-4a0a-BF2D-61DB268DBEF5"), ClassInterface(ClassInterfaceType.None)]
	public class ACIProperties : IACIProperties, ISerializable, IDeserializationCallback
	{
        /// <summary>
        /// Custom deserialization info
        /// </summary>
		private SerializationInfo m_oSerializationInfo;

        /// <summary>
        ///  Data store.  Maintains insertion order and is case-insensitive.
        /// </summary>
        private OrderedDictionary m_oOrderedDictionary = new OrderedDictionary();

        /// <summary>
        /// Ctor
        /// </summary>
		public ACIProperties()
		{
		}

        /// <summary>
        /// Gets all the keys.
        /// </summary>
		public ICollection Keys { get { return this.m_oOrderedDictionary.Keys; } }

        /// <summary>
        /// Insert or update an property.
        /// </summary>
        /// <param name="strKey">the key</param>
        /// <param name="oObj">the obj</param>
        public void Put(string strKey, Object oObj)
        {
            m_oOrderedDictionary[strKey.ToUpperInvariant()] = oObj;
        }

        /// <summary>
        /// Get a property.
        /// </summary>
        /// <param name="strKey">the key of the obj to get</param>
        public Object Get(string strKey)
        {
			return m_oOrderedDictionary[strKey.ToUpperInvariant()];
        }

        /// <summary>
        /// Array index operator.  Same as calling Get() (read-only).
        /// </summary>
        public object this[string strKey]
        {
            get
            {
                return Get(strKey);
            }
        }

        /// <summary>
        /// Gets a key at the specified index, else return null.
        /// </summary>
        /// <param name="nIndex">The index to use.</param>
        public string GetKey(int nIndex)
		{
            int nCurrIndex = 0;

			foreach (string key in m_oOrderedDictionary.Keys)
			{
				if (nCurrIndex == nIndex)
				{ // Index found
					return key;
				}
				nCurrIndex++;
			}

			return null; // Index not found
		}

        /// <summary>
        /// Gets a value at the specified index, else return null.
        /// </summary>
        /// <param name="nIndex">The index to use.</param>
		public object GetValue(int nIndex)
		{
			int nCurrIndex = 0;

			foreach (object obj in m_oOrderedDictionary.Values)
			{
				if (nCurrIndex == nIndex)
				{ // Index found
					return obj;
				}
				nCurrIndex++;
			}

			return null; // Index not found
		}

        /// <summary>
        /// Stores the value as a null object with a key for future retrieval.
        /// </summary>
        /// <param name="strKey">key to use when adding the key value pair</param>
        public void AddNull(string strKey)
        {
            Put(strKey, null);
        }

        /// <summary>
        /// Stores the value as a string object with a key for future retrieval.
        /// </summary>
        /// <param name="strKey">key to use when adding the key value pair</param>
        /// <param name="strValue">the string to add under the specified key</param>
        public void AddString(string strKey, string strValue) {
            Put(strKey, strValue);
        }

        /// <summary>
        /// Stores the value as an int object with a key for future retrieval.
        /// </summary>
        /// <param name="strKey">key to use when adding the key value pair</param>
        /// <param name="nValue">the int to add under the specified key</param>
		public void AddInt32(string strKey, int nValue) {
			Put(strKey, nValue);
		}

        /// <summary>
        /// Stores the value as a byte[] object with a key for future retrieval.
        /// </summary>
        /// <param name="strKey">key to use when adding the key value pair</param>
        /// <param name="byValueArray">the byte[] to add under the specified key</param>
		public void AddByteArray(string strKey, Byte[] byValueArray) {
			Put(strKey, byValueArray);
		}

        /// <summary>
        /// Stores the value as a DateTime object with a key for future retrieval.
        /// </summary>
        /// <param name="strKey">key to use when adding the key value pair</param>
        /// <param name="dtmValue">the DateTime to add under the specified key</param>
        public void AddDateTime(string strKey, DateTime dtmValue)
        {
            Put(strKey, dtmValue);
        }

        /// <summary>
        /// Stores the value as an ACIProperties object with a key for future retrieval.
        /// </summary>
        /// <param name="strKey">key to use when adding the key value pair</param>
        /// <param name="oValue">the ACIProperties to add</param>
        public void AddAciProperties(string strKey, IACIProperties oValue) {
            Put(strKey, oValue);
        }

        /// <summary>
        /// Count property for this collection
        /// </summary>
        public int Count {
            get {
                return m_oOrderedDictionary.Count;
            }
        }

        /// <summary>
        /// Clears all the objects out of this collection.
        /// </summary>
        public void Clear() {
			m_oOrderedDictionary.Clear();
        }

        /// <summary>
        /// Does this collection contain an item with the key?
        /// </summary>
        /// <param name="strKey">the key to look for</param>
		public bool ContainsKey(string strKey) {
			return(m_oOrderedDictionary.Contains(strKey.ToUpperInvariant()));
        }

        /// <summary>
        /// Removes the stored value with the passed in key.
        /// </summary>
        /// <param name="strKey"></param>
        public void Remove(string strKey) {
			m_oOrderedDictionary.Remove(strKey.ToUpperInvariant());
        }

        /// <summary>
        /// A protected, overloaded constructor that is needed to allow this object to be serialized and deserialized.
        /// </summary>
        /// <param name="oInfo"></param>
        /// <param name="oContext"></param>
        protected ACIProperties(SerializationInfo oInfo, StreamingContext oContext) : base()
        {
            // The deserialization constructor will be called before the IDeserializationCallback.OnDeserialization() method is called.
            // We cannot instantiate the values of the created object until the IDeserializationCallback.OnDeserialization() method is called.
            // Thus, pass the information setiailized to us to the IDeserializationCallback.OnDeserialization() method.
            m_oSerializationInfo = oInfo;
        }

        /// <summary>
        /// The IDeserializationCallback.OnDeserialization() method is used to construct the object after the object has been serialized.
        /// </summary>
        /// <param name="oSender"></param>
        void IDeserializationCallback.OnDeserialization(object oSender)
        {
            // Re-construct the ordered dictionary that we are trying to serialize.
            string[] keyArray = (string[])m_oSerializationInfo.GetValue("Keys", typeof(string[]));
            object[] valueArray = (object[])m_oSerializationInfo.GetValue("Values", typeof(object[]));

            int nKeyLength = keyArray.GetLength(0);
            for (int i = 0; i < nKeyLength; i++)
            {
                Put(keyArray[i], valueArray[i]);
            }
        }

        /// <summary>
        /// The GetObjectData() method is executed automatically by the serialization formatter when the object is being serialized.  It basically creates a mapping of user-defined keys to values that will be persisted.
        /// </summary>
        /// <param name="oInfo"></param>
        /// <param name="oContext"></param>
        public void GetObjectData(SerializationInfo oInfo, StreamingContext oContext)
        {
            string[] keyArray = new string[m_oOrderedDictionary.Count];
            m_oOrderedDictionary.Keys.CopyTo(keyArray, 0);
            oInfo.AddValue("Keys", keyArray);

            object[] valueArray = new object[m_oOrderedDictionary.Count];
            m_oOrderedDictionary.Values.CopyTo(valueArray, 0);
            oInfo.AddValue("Values", valueArray);
        }

        /// <summary>
        /// Adds an object as a value in an existing collection using
        /// a string as the key.
        /// </summary>
        /// <param name="strKey"></param> Collection's index name.
        /// <param name="oObj"></param> Data for the new collection.
        public void Add(string strKey, Object oObj)
        {
            m_oOrderedDictionary.Add(strKey.ToUpperInvariant(), oObj);
        }

        /// <summary>
        /// Is this collection empty?
        /// </summary>
        public bool IsEmpty()
        {
            return (0 == m_oOrderedDictionary.Count);
        }

        /// <summary>
        /// Does this collection contain a collection value for this key?
        /// </summary>
        /// <param name="strKey"></param> Collection's index name.
        public bool Contains(string strKey) 
        {
            return m_oOrderedDictionary.Contains(strKey.ToUpperInvariant());
        }

        /// <summary>
        /// Retrieves the object to be used for Synchronization
        /// </summary>
        /// <returns>Gets the object used to synchronize this collection.</returns>
        public Object SyncRoot() 
        {
            return ((ICollection) m_oOrderedDictionary).SyncRoot;
        }

        /// <summary>
        /// Number of items in this ACIProperties
        /// </summary>
        public int Size {
            get {
                return m_oOrderedDictionary.Count;
            }
        }

        /// <summary>
        /// Returns the values of this object
        /// </summary>
		public ICollection Values {
			get {
				return m_oOrderedDictionary.Values;
			}
		}
    }
}
