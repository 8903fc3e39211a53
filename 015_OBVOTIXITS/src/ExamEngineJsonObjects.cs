/*
 * Plain data classes with no logic: a string list, a long ID, a long-to-int map, and scores with
 * per-category values.
 */
using System.Collections.Generic;

namespace OBVOTIX.ITS
{
    internal class AreExamsAvailableData
    {
        public List<string> Exams { get; set; }
    }

    internal class CurrentExamData
    {
        public long CandidateExamID { get; set; }
    }

    internal class InitReturnData
    {
        public Dictionary<long, int> LogIDs;

        public InitReturnData()
        {
            // Starts empty rather than null, so entries can be added right away.
            this.LogIDs = new Dictionary<long, int>();
        }
    }

    internal class LiveApplicationScore
    {
        public double Score { get; set; }
        public double RawScore { get; set; }
        public Dictionary<string, double> Categories { get; set; }
    }
}
