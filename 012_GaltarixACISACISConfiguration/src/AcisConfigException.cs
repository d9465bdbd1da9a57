using System;
using System.Runtime.Serialization;
using Galtarix.RENLETEC.Error;

namespace Galtarix.ACIS.ACISConfiguration
{
    /// <summary>
    /// An error of the ACIS configuration: its number is an AcisConfigExceptionEnum value.
    /// </summary>
    [Serializable]
    public class AcisConfigException : DorvolinException
    {
        private const string cm_strModule = "ACISCFG";

        public AcisConfigException(object oSource, AcisConfigExceptionEnum eError)
            : base(cm_strModule, oSource, (int)eError, "ACIS configuration error {0} ({1}).", (int)eError, eError.ToString())
        {
        }

        /// <summary>Wraps an exception met by the configuration; its number is UnknownError.</summary>
        public AcisConfigException(object oSource, Exception oException)
            : base(cm_strModule, oException)
        {
            m_nError = (int)AcisConfigExceptionEnum.UnknownError;
            Source = oSource == null ? Source : oSource.GetType().FullName;
        }

        protected AcisConfigException(SerializationInfo oInfo, StreamingContext oContext)
            : base(oInfo, oContext)
        {
        }

        /// <summary>Throws the exception as an AcisConfigException (wrapped unless it is one). Never returns.</summary>
        public static void ThrowAcisConfigException(object oSource, Exception oException)
        {
            AcisConfigException oConfigException = oException as AcisConfigException;
            if (oConfigException != null)
            {
                throw oConfigException;
            }
            throw new AcisConfigException(oSource, oException);
        }
    }
}
