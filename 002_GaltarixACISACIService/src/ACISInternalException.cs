/*
 * Wraps this service's errors in DorvolinException under the fixed module tag "ACISV". The
 * constructors that take an ACIServerExceptionsEnum cast it to int and use that number twice: as
 * the error code, and as the key for looking up the message text in ACIServiceRes. They pass up to
 * three extra objects to the base along with the message. The other two constructors re-wrap an
 * existing exception under the same tag, so the error keeps this module's identity.
 */
using System;
using Galtarix.RENLETEC.Error;
using Galtarix.ACIS.ACISInterface;

namespace Galtarix.ACIS.ACIService {
	public class ACISInternalException : DorvolinException {
        private const string cm_strACISModule = "ACISV";
		/// <summary>
		/// A fresh resource manager is built for every construction, so the message text comes from
		/// the current resource set and no state is cached here.
		/// </summary>
		public ACISInternalException ( object oSource, ACIServerExceptionsEnum eType ) : base ( cm_strACISModule, oSource, (int)eType, (new ACIServiceRes ()).GetString ( (int)eType ) ) {
		}	// end DorvolinException ()
		public ACISInternalException ( object oSource, ACIServerExceptionsEnum eType, object oParam1 ) : base ( cm_strACISModule, oSource, (int)eType, (new ACIServiceRes ()).GetString ( (int)eType ), new object[] { oParam1 } ) {
		}	// end DorvolinException ()
		public ACISInternalException ( object oSource, ACIServerExceptionsEnum eType, object oParam1, object oParam2 ) : base ( cm_strACISModule, oSource, (int)eType, (new ACIServiceRes()).GetString((int)eType), oParam1, oParam2 ) {
		}	// end DorvolinException ()
		public ACISInternalException ( object oSource, ACIServerExceptionsEnum eType, object oParam1, object oParam2, object oParam3 ) : base ( cm_strACISModule, oSource, (int)eType, (new ACIServiceRes()).GetString((int)eType), oParam1, oParam2, oParam3 ) {
		}	// end DorvolinException ()
        /// <summary>
        /// Used by ACIServerLog.LogError and the broadcast code to turn any caught exception into
        /// one with an Error number, Source and MessageWithNumber.
        /// </summary>
        public ACISInternalException ( DorvolinException oException ) : base ( cm_strACISModule, oException ) {
        }	// end DorvolinException ()
        public ACISInternalException ( Exception oException ) : base ( cm_strACISModule, oException ) {
        }	// end DorvolinException ()
    }   // end ACISInternalException Class
}
