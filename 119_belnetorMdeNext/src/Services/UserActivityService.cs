/*
 * Runs a one-shot inactivity timer that invokes TimeoutAction on the UI thread once the configured
 * minutes pass without ResetTimer being called; Start(0) turns it off.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace belnetor.Mde.Next.Services
{
  public class UserActivityService
  {
    /// <summary>
    /// The five-minute default applies only if ResetTimer runs before Start.
    /// </summary>
    TimeSpan _timeout = TimeSpan.FromMinutes(5);
    private Timer _timer;

    public Func<Task> TimeoutAction;

    public void Start(int timeoutMinutes = 0)
    {
      if (timeoutMinutes == 0)
      { 
        Stop();
        return;
      }
      _timeout = TimeSpan.FromMinutes(timeoutMinutes);
      ResetTimer();
    }

    public void Stop()
    {
      _timer?.Dispose();
      _timer = null;
    }

    public void ResetTimer()
    {
      Stop();
      // An infinite period makes the timer fire once; each call replaces the old timer and
      // restarts the countdown.
      _timer = new Timer(OnTimerElapsed, null, _timeout, Timeout.InfiniteTimeSpan);
    }

    private void OnTimerElapsed(object state)
    {
      Device.BeginInvokeOnMainThread(() =>
      {
        TimeoutAction?.Invoke();
      });
    }
  }
}
