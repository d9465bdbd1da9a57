using System;

namespace ACLicInf
{
   /// <summary>
   /// A licence as the licence server reports it to its clients.
   /// </summary>
   public interface ILicenseInfo
   {
      int ID { get; }
      string Name { get; }
      int FeatureCountMax { get; }
      int PeriodicVolumeTime { get; }
      int PeriodicVolumeMax { get; }
      int AbsoluteVolumeMax { get; }
      DateTime Expires { get; }
      int FeatureCountCurrent { get; }
      int PeriodicVolumeCurrent { get; }
      DateTime PeriodStart { get; }
      int AbsoluteVolumeCurrent { get; }

      bool IsVolumeLicense();
      bool IsFeatureLicense();
      int GetAvailableVolume();
      bool IsSystemLicense();
   }

   /// <summary>
   /// A licence with its absolute volume split into expirable parts.
   /// </summary>
   public interface ILicenseInfoExt : ILicenseInfo
   {
      IExpirableVolume[] ExpirableVolumes { get; }
      int NonExpirableAbsoluteVolumeCurrent { get; }
      int NonExpirableAbsoluteVolumeMax { get; }
   }

   /// <summary>
   /// A part of a volume licence that expires on its own date.
   /// </summary>
   public interface IExpirableVolume
   {
      int VolumeMax { get; }
      DateTime Expires { get; }
      int VolumeCurrent { get; }
   }
}
