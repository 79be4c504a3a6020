/*
 * Sends progress reports for long loops. AutoCallback fills in the shared ClbData fields and hands
 * itself to a user function: once at the start, every few steps while running, and once at the
 * end. The first constructor derives the step from image width and height, so small images get no
 * reports at all; the second takes a fixed step. A step of zero disables every call, and the user
 * function can stop the loop by returning false from a running report.
 */
namespace Utils
{
    using System;

    public class ClbData
    {
        public enum Status
        {
            Start,
            Running,
            End,
        }

        public Status status;
        public object userData;
        public string text;
        public long minValue;
        public long maxValue;
        public long currentValue;
    }

    public class AutoCallback : ClbData, IDisposable
    {
        private readonly Func<ClbData, bool> clbFun;
        private long linesPerTime;

        /// <summary>
        /// The Start call is sent only when a step was derived; maxValue counts rows.
        /// </summary>
        public AutoCallback(long width, long height, Func<ClbData, bool> clbFun, object userData, string text = "Loading…") {
            this.clbFun = clbFun;
            this.userData = userData;
            this.text = text;
            linesPerTime = clbFun != null ? LinesPerTime(width, height) : 0;
            if (linesPerTime != 0) {
                minValue = 0;
                maxValue = height;
                currentValue = 0;
                status = Status.Start;
                clbFun((ClbData)this);
            }
        }

        public AutoCallback(Func<object, bool> clbFun, object userData, long total, long perTime, string text = "Loading…") {
            this.clbFun = clbFun;
            this.userData = userData;
            this.text = text;
            linesPerTime = clbFun != null ? perTime : 0;
            if (linesPerTime != 0) {
                minValue = 0;
                maxValue = total;
                currentValue = 0;
                status = Status.Start;
                clbFun(this);
            }
        }

        public void Dispose() {
            Close();
        }

        /// <summary>
        /// Zeroing the step after the End call makes any later Close or Dispose do nothing.
        /// </summary>
        public void Close() {
            if (linesPerTime != 0) {
                status = Status.End;
                linesPerTime = 0;
                clbFun((ClbData)this);
            }
        }

        /// <summary>
        /// Fires when cur is a multiple of the step and reports cur + 1 as done. It returns the
        /// user function's answer so the caller can abort.
        /// </summary>
        public bool Callback(long cur) {
            if (linesPerTime != 0 && (cur % linesPerTime) == 0) {
                currentValue = cur + 1;
                status = Status.Running;
                if (!clbFun((ClbData)this)) {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Returns 0 below 360000 pixels. Example: 1000 x 1000 gives 0.009 * sqrt(640000) = 7.2,
        /// truncated to 7. Results under 2 also become 0.
        /// </summary>
        private long GetCallbackFreq(long volumeInPixels) {
            const long VolMaxFreqSlow = 360000;

            if (volumeInPixels < VolMaxFreqSlow) {
                return 0;
            }

            var result = (long)(0.009 * Math.Sqrt(volumeInPixels - VolMaxFreqSlow));
            return result >= 2 ? result : 0;
        }

        /// <summary>
        /// Continuing the example, 1000000 / 7 / 1000 = 142 rows per report. The width check avoids
        /// dividing by zero.
        /// </summary>
        private long LinesPerTime(long width, long height) {
            var volumeInPixels = width * height;
            var freq = GetCallbackFreq(volumeInPixels);
            return (freq == 0 || width == 0) ? 0 : volumeInPixels / freq / width;
        }
    }
}
