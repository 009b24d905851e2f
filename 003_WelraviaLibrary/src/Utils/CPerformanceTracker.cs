/*
 * Adds up wall-clock time and use counts per label for code sections wrapped in StartTracking and
 * EndTracking. StartTracking pushes the current tick count onto the label's stack, so nested
 * sections with one label pair up last-in-first-out. EndTracking pops that count, adds the elapsed
 * ticks and counts one use. Both do nothing while EnableTracking is false, which is the starting
 * state. ToString lists each label's totals.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace Welravia.Library.Utils
{
    [Serializable]
    public class CPerformanceTracker
    {
        private Dictionary<string, CTrackerData> _tracker = new Dictionary<string, CTrackerData>();

        public CPerformanceTracker()
        {
            EnableTracking = false;
        }

        public override string ToString()
        {
            StringBuilder Returned = new StringBuilder();
            foreach (KeyValuePair<string, CTrackerData> KeyVal in _tracker)
            {
                // Example: 25,000,000 ticks show as 2.5 seconds, since a second holds 10,000,000
                // ticks.
                Returned.AppendLine(KeyVal.Key + ", Time(ticks): " + KeyVal.Value.TotalTicks + ", Time(seconds): " + (Math.Round(KeyVal.Value.TotalTicks / (double)TimeSpan.TicksPerSecond, 2)) + ", #: " + KeyVal.Value.NumUsed);
            }

            return Returned.ToString();
        }

        public bool EnableTracking
        {
            get;
            set;
        }

        public void StartTracking(string Label)
        {
            if (!EnableTracking)
            {
                return;
            }
            if (!_tracker.ContainsKey(Label))
            {
                _tracker.Add(Label, new CTrackerData());
            }

            _tracker[Label].Current.Push(DateTime.Now.Ticks);
        }

        public void EndTracking(string Label)
        {
            try
            {
                if (!EnableTracking)
                {
                    return;
                }

                // An unknown label is ignored.
                if (_tracker.ContainsKey(Label))
                {
                    CTrackerData myTD = _tracker[Label];
                    myTD.NumUsed = myTD.NumUsed + 1;
                    // An end with no pending start pops an empty stack, and the catch turns that
                    // into an exception naming the label.
                    myTD.TotalTicks = myTD.TotalTicks + (DateTime.Now.Ticks - myTD.Current.Pop());
                }
            }
            catch (Exception)
            {
                throw new Exception("Error while tracking for " + Label);
            }
        }

    }

    [Serializable]
    public class CTrackerData
    {
        public long TotalTicks = 0;
        public long NumUsed = 0;
        public Stack<long> Current = new Stack<long>();
    }
}
