/*
 * Keeps license-server housekeeping running in the background and hands license data to callers.
 * The two workers have the same shape: each stores the object it drives and starts itself from its
 * constructor. On every wake, one worker runs connection cleanup on the license interface and the
 * other runs a flush on the implementation. LicenseInfo copies a license's limits and usage into
 * plain serializable fields. ComDisposer releases a COM object when its using block ends.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;

using Galtarix.ACLicDefsLib;
using Galtarix.ACLicImpLib;

namespace Galtarix.RENLETEC.ACLicSrv
{
	/// <summary>
	/// This contains a background check licenses thread that wakes up and verifies
	/// the number of allowable pooled connections to the license server
	/// </summary>
	internal class LicBackgroundConnectionCleanup : Galtarix.RENLETEC.Threading.BackgroundWorker
	{
		private LicInterface m_oLicInf;

		internal LicBackgroundConnectionCleanup(LicInterface oLicInf, TimeSpan oDelayTime )
			: base( oDelayTime, ThreadPriority.Normal )
		{
			// Start the thread
			m_oLicInf = oLicInf;
			// Called only after m_oLicInf is set, because DoWork reads that field.
			OnStart();
		}

		/// <summary>
		/// Discards every exception the base class passes in, so a failed cleanup pass is not
		/// reported from here.
		/// </summary>
		protected override void HandleException( Exception oException ) 				   {}

		protected override string GetBackgroundThreadName()
		{
			return "License Server Connection Cleanup";
		}

		protected override bool DoWork()
		{
			// Going to call connection cleanup without ever CheckLicenses
			m_oLicInf.LicConnectionCleanup();
			return false;
		}
	}

	/// <summary>
	/// Drops all wrapper references to the held COM object at once through
	/// Marshal.FinalReleaseComObject. A null object is accepted and makes Dispose do nothing.
	/// </summary>
	public class ComDisposer: IDisposable
	{
		private object comObject;

		public ComDisposer(object comObject)
		{
			this.comObject = comObject;
		}

		#region IDisposable Members

		public void Dispose()
		{
			if (comObject != null)
			{
				System.Runtime.InteropServices.Marshal.FinalReleaseComObject(comObject);
			}
		}

		#endregion
	}

	/// <summary>
	/// Snapshot of one license. The constructor copies each value from the implementation object
	/// once, so later changes on that object are not seen here. A max below zero marks that limit
	/// as not in use.
	/// </summary>
	[Serializable]
	public class LicenseInfo : ACLicInf.ILicenseInfo
	{
		int						m_nID;
		string					m_strName;
		int						m_nFeatureCountMax;
		int						m_nPeriodicVolumeTime;
		int						m_nPeriodicVolumeMax;
		int						m_nAbsoluteVolumeMax;
		DateTime				m_dtmExpires;
		int						m_nFeatureCountCurrent;
		int						m_nPeriodicVolumeCurrent;
		DateTime				m_dtmPeriodStart;
		int						m_nAbsoluteVolumeCurrent;
		bool					m_bSystemLicense;

		internal LicenseInfo( ILicenseInfoImp oLicInfo )
		{
			m_nID						= oLicInfo.ID;
			m_strName					= oLicInfo.Name;
			m_nFeatureCountMax			= oLicInfo.FeatureCountMax;
			m_nPeriodicVolumeTime		= oLicInfo.PeriodicVolumeTime;
			m_nPeriodicVolumeMax		= oLicInfo.PeriodicVolumeMax;
			m_nAbsoluteVolumeMax		= oLicInfo.AbsoluteVolumeMax;
			m_dtmExpires				= oLicInfo.Expires;
			m_nFeatureCountCurrent		= oLicInfo.FeatureCountCurrent;
			m_nPeriodicVolumeCurrent	= oLicInfo.PeriodicVolumeCurrent;
			m_dtmPeriodStart			= oLicInfo.PeriodStart;
			m_nAbsoluteVolumeCurrent	= oLicInfo.AbsoluteVolumeCurrent;
			m_bSystemLicense			= oLicInfo.SystemLicense;
		}

		#region Properties

		public int ID
		{
			get{ return m_nID; }
		}
		public string Name
		{
			get{ return m_strName; }
		}
		public int FeatureCountMax
		{
			get{ return m_nFeatureCountMax; }
		}
		public int PeriodicVolumeTime
		{
			get{ return m_nPeriodicVolumeTime; }
		}

		public int PeriodicVolumeMax
		{
			get{ return m_nPeriodicVolumeMax; }
		}

		public int AbsoluteVolumeMax
		{
			get{ return m_nAbsoluteVolumeMax; }
		}

		public DateTime Expires
		{
			get{ return m_dtmExpires; }
		}

		public int FeatureCountCurrent
		{
			get{ return m_nFeatureCountCurrent; }
		}

		public int PeriodicVolumeCurrent
		{
			get{ return m_nPeriodicVolumeCurrent; }
		}

		public DateTime PeriodStart
		{
			get{ return m_dtmPeriodStart; }
		}

		public int AbsoluteVolumeCurrent
		{
			get{ return m_nAbsoluteVolumeCurrent; }
		}
		
		#endregion
		
		#region Methods to Access Private Fields

		public bool IsVolumeLicense()
		{
			// return true if this license has is a
			// volume license
			return( (this.m_nPeriodicVolumeMax >= 0) || (this.m_nAbsoluteVolumeMax >= 0) );
		}

		public bool IsFeatureLicense()
		{
			// return true if this license has is a
			// feature license
			return( this.m_nFeatureCountMax >= 0 );
		}

		/// <summary>
		/// Adds up the unused amount of each limit in use. With a periodic max of 100 and 40 used,
		/// plus an absolute max of 50 and 10 used, the result is 60 + 40 = 100; with only the
		/// absolute limit set, it is 40. The result goes below zero when usage passes a max.
		/// </summary>
		public int GetAvailableVolume()
		{
			// return the available volume left
			// in this license if it is a volume
			// license or -1 if it is not

			if( this.IsVolumeLicense() )
			{
				int nAvailable = 0;
				if( this.m_nPeriodicVolumeMax >= 0  )
				{
					nAvailable = this.m_nPeriodicVolumeMax - 
						this.m_nPeriodicVolumeCurrent;
				}

				if( this.m_nAbsoluteVolumeMax >= 0 )
				{
					nAvailable += this.m_nAbsoluteVolumeMax - 
						this.m_nAbsoluteVolumeCurrent;
				}	
				return nAvailable;
			}
			else
			{
				return -1;
			}
		}

		public bool IsSystemLicense()
		{
			return m_bSystemLicense;
		}

		#endregion
	}

	internal class LicBackgroundFlusher : Galtarix.RENLETEC.Threading.BackgroundWorker
	{
		private CLicInterfaceImpClass m_oImp;

		internal LicBackgroundFlusher(CLicInterfaceImpClass oImp, TimeSpan oDelayTime )
			: base( oDelayTime, ThreadPriority.Normal )
		{
			// Start the thread
			m_oImp = oImp;
			// Follows the same order as the cleanup worker: the implementation is stored before
			// OnStart, since DoWork calls into it.
			OnStart();
		}

		protected override void HandleException( Exception oException ) 				   {}

		protected override string GetBackgroundThreadName()
		{
			return "License Server Background Flusher";
		}

		protected override bool DoWork()
		{
			m_oImp.BackgroundFlush();
			return false;
		}
	}
}
