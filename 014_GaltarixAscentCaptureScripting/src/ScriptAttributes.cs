using System;
using Galtarix.AscentCaptureModule;

namespace Galtarix.AscentCapture.Scripting
{
    /// <summary>The capture module that runs a script (set by the host through NetScript).</summary>
    public enum ApplicationEnum
    {
        Unknown = 0,
        Validation = 1,
        Verification = 2,
        Recognition = 3
    }

    /// <summary>Ties a FieldScript variable of a validation script to the index field of that name.</summary>
    [AttributeUsage(AttributeTargets.Field | AttributeTargets.Property, AllowMultiple = false)]
    public sealed class IndexFieldVariableAttribute : Attribute
    {
        private readonly string m_strName;

        public IndexFieldVariableAttribute(string strName)
        {
            m_strName = strName;
        }

        public string Name
        {
            get { return m_strName; }
        }
    }

    /// <summary>Tells the host whether the field events are to be skipped when a document closes.</summary>
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = false, Inherited = true)]
    public sealed class SuppressFieldEventsOnDocCloseAttribute : Attribute
    {
        private readonly bool m_bSuppress;

        public SuppressFieldEventsOnDocCloseAttribute(bool bSuppress)
        {
            m_bSuppress = bSuppress;
        }

        public bool SuppressFieldEventsOnDocClose
        {
            get { return m_bSuppress; }
        }
    }

    /// <summary>Thrown by a script's field handler to reject the entered data; the host shows the message.</summary>
    [Serializable]
    public class ValidationErrorException : Exception
    {
        private readonly IndexField m_oActiveField;

        public ValidationErrorException(string strMessage)
            : this(strMessage, null)
        {
        }

        public ValidationErrorException(string strMessage, IndexField oActiveField)
            : base(strMessage)
        {
            m_oActiveField = oActiveField;
        }

        /// <summary>The index field that is to get the focus (null: the current one).</summary>
        public IndexField ActiveField
        {
            get { return m_oActiveField; }
        }
    }
}
