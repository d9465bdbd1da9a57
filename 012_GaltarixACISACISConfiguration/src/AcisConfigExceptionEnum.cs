using System.Runtime.InteropServices;

namespace Galtarix.ACIS.ACISConfiguration
{
    #region Enums

    /// <summary>
    /// Summary description for AcisConfigExceptionEnum.
    /// </summary>

    [GuidAttribute("BAFD8162-493E-4609-AFBC-9B006FFB4C83")]
    [ComVisibleAttribute(true)]
    public enum AcisConfigExceptionEnum
    {
        /// <summary>
        /// No exception
        /// </summary>
        NoException = 0,

        /// <summary>
        /// Cannot open the acis database
        /// </summary>
        CantOpenAcisDatabase = 101,

        /// <summary>
        /// Cannot open the batch cat database
        /// </summary>
        CantOpenBatchDatabase = 102,

        /// <summary>
        /// Cannot connect to license server
        /// </summary>
        CantConnectToLicenseServer = 103,

        /// <summary>
        /// Cannot load a license.
        /// </summary>
        LoadLicenseError = 110,

        /// <summary>
        /// Data is missing.
        /// </summary>
        DataMissing = 104,

        /// <summary>
        /// Profile is assigned to a site.
        /// </summary>
        ProfileIsAssigned = 105,

        /// <summary>
        /// A generic "some other thing went wrong" error.
        /// </summary>
        ClientComError = 107,

        /// <summary>
        /// Assign to profile error.
        /// </summary>
        AssignProfileError = 108,

        /// <summary>
        /// Assign with none profile
        /// </summary>
        AssignNoneProfile = 109,

        /// <summary> 
        /// Unknown error. Don't add to this section.
        /// </summary>
        UnknownError = 1000,

        /// <summary>
        /// Unable to get the activation code for remote rsa
        /// </summary>
        UnableGetRemoteActivationCode = 110,

        /// <summary>
        /// Site License could not be obtained
        /// </summary>
        SiteLicNotObtained = 111,

        /// <summary>
        /// Acis tried to return a license it has previously obtained, but it no longer exists somehow.
        /// </summary>
        LicenseNoLongerExists = 112,

        /// <summary>
        /// The site has a version number not compatible with the profile it's getting.
        /// </summary>
        SiteVersionNotCompatible = 113,

        /// <summary>
        /// The profile the site is using is out of sync with the server's version of the same
        /// profile.  This is most likely a profile that is only assigned to one user, so we
        /// needn't hit the server when the user limit is down to one.
        /// </summary>
        SiteNotSynchronized = 114,

        /// <summary>
        /// We tried to remove an alternate pointing at our machine.
        /// </summary>		
        RemoveAlternateSite = 115,

        /// <summary>
        /// We attempted to create a new site that has the same name as an existing site.
        /// </summary>
        DuplicateSiteName = 116,

        /// <summary>
        /// The we've noted a change in the site or profile records.  We have to refresh 
        /// and try and get a site again.
        /// </summary>
        DatabaseNeedsRefresh = 117,
    }

    #endregion
}
