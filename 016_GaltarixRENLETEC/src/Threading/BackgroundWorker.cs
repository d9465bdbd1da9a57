using System;
using System.Threading;

namespace Galtarix.RENLETEC.Threading
{
   /// <summary>
   /// Runs DoWork on a named background thread every interval from OnStart until OnStop.
   /// DoWork returning true means there is more work: it runs again at once. An exception from
   /// DoWork goes to HandleException and the thread goes on. DoStop runs on the thread when it ends.
   /// </summary>
   [CLSCompliant(true)]
   public abstract class BackgroundWorker
   {
      private readonly TimeSpan m_oDelay;
      private readonly ThreadPriority m_ePriority;
      private readonly ManualResetEvent m_oStopEvent = new ManualResetEvent(false);
      private Thread m_oThread;

      protected BackgroundWorker(TimeSpan oDelay)
         : this(oDelay, ThreadPriority.Normal)
      {
      }

      protected BackgroundWorker(TimeSpan oDelay, ThreadPriority ePriority)
      {
         m_oDelay = oDelay;
         m_ePriority = ePriority;
      }

      /// <summary>Does one piece of work; true means run again at once.</summary>
      protected abstract bool DoWork();

      protected abstract void HandleException(Exception oException);

      protected abstract string GetBackgroundThreadName();

      protected virtual ApartmentState GetBackgroundApartmentState()
      {
         return ApartmentState.MTA;
      }

      /// <summary>Runs on the background thread as it ends.</summary>
      protected virtual void DoStop()
      {
      }

      /// <summary>Starts the background thread (no-op while it runs).</summary>
      public void OnStart()
      {
         lock (m_oStopEvent)
         {
            if (m_oThread != null)
            {
               return;
            }
            m_oStopEvent.Reset();
            m_oThread = new Thread(Run);
            m_oThread.Name = GetBackgroundThreadName();
            m_oThread.IsBackground = true;
            m_oThread.Priority = m_ePriority;
            m_oThread.SetApartmentState(GetBackgroundApartmentState());
            m_oThread.Start();
         }
      }

      /// <summary>Stops the background thread and waits for it to end.</summary>
      public void OnStop()
      {
         Thread oThread;
         lock (m_oStopEvent)
         {
            oThread = m_oThread;
            m_oThread = null;
            m_oStopEvent.Set();
         }
         if (oThread != null && oThread != Thread.CurrentThread)
         {
            oThread.Join();
         }
      }

      private void Run()
      {
         try
         {
            while (!m_oStopEvent.WaitOne(0))
            {
               bool bMoreWork = false;
               try
               {
                  bMoreWork = DoWork();
               }
               catch (Exception oException)
               {
                  try
                  {
                     HandleException(oException);
                  }
                  catch (Exception)
                  {
                  }
               }
               if (!bMoreWork && m_oStopEvent.WaitOne(m_oDelay))
               {
                  break;
               }
            }
         }
         finally
         {
            try
            {
               DoStop();
            }
            catch (Exception oException)
            {
               try
               {
                  HandleException(oException);
               }
               catch (Exception)
               {
               }
            }
         }
      }
   }
}
