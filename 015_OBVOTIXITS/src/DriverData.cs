using System;
using System.Collections.Generic;

namespace OBVOTIX.ITS
{
    /// <summary>
    /// The exam the console hands to the driver; Json.NET fills it, so the field names are the
    /// console's JSON keys.
    /// </summary>
    public class ExamStartData
    {
        public long CandidateExamID;
        public string CandidateID;
        public long CenterID;
        public string ExamID;
        public string ExamFormName;
        public long ExamVersionID;
        public string ExamContentPath;
        public string DataPath;
        public string ExternalProgramID;
        public string DiagnosticsEndpoint;
        public string Language;
        public string ContainerPassword;
        public bool IsBetaExam;
        public bool IsADAExam;
        public double ADAMultiplier;
        public bool PingRequired;
        public long CompassOptions;
        public int TimesStarted;
        public DateTime ExamDateTime;
        public DateTime? CompleteDateTime;
        public bool QAMode;
        public bool QAIsSequential;
        public bool QADevMode;
        public bool QALockdownEnabled;
        public int QARandomizationSeed;
    }

    /// <summary>
    /// The scored exam posted to the console.
    /// </summary>
    public class ExamResultData
    {
        public long CandidateExamID;
        public DateTime ExamDateTime;
        public long ExamVersionID;
        public bool IsADA;
        public int NumTestStarts;
        public int TimeInvolved;
        public List<Item> Items;

        public ExamResultData()
        {
            Items = new List<Item>();
        }
    }

    public class Item
    {
        public string ItemID;
        public string ItemState;
        public string Comments;
        public bool MarkedForReview;
        public int TimeInvolved;
        public int TotalTime;
        public List<ScoringPoint> ScoringPoints;
    }

    public class ScoringPoint
    {
        public string CandidateResponse;
        public bool IsScored;
        public decimal RawScore;
        public decimal Weight;
        public int SkillGroupNum;
    }

    /// <summary>
    /// The body every job posts to the console.
    /// </summary>
    public class DriverRequest
    {
        public object ResultObj;
        public object ErrorObj;
        public bool CompletedSuccessfully;
        public string WorkingDirectory;
    }

    public class PauseRequest
    {
        public object ResultObj;
        public object ErrorObj;
        public bool PauseSuccessful;
    }

    public class ResumeRequest
    {
        public object ResultObj;
        public object ErrorObj;
        public bool ResumeSuccessful;
    }

    /// <summary>
    /// What the console asks the driver to do next (response header NextDriverFunction).
    /// </summary>
    public enum DriverFunction
    {
        Close,
        Init,
        HealthCheck,
        ExamsAvailable,
        StartExam,
        GetResults,
        GetResultBinFile,
        GetActivityLog,
        GetDriverLog,
        CleanupExam,
        CleanupLog,
        Ping,
        NextTest,
        PreviousTest,
        PauseExam,
        ResumeExam,
        ShutdownExam
    }

    /// <summary>
    /// The state of an exam kept in working\&lt;id&gt;.state; Init reports it as a number.
    /// </summary>
    public enum DriverState
    {
        Started,
        Paused,
        Completed,
        Errored
    }

    internal class TranslationData
    {
        public string name;
        public int priority;
        public long custom;
        public long programId;
        public string translation;
    }

    /// <summary>
    /// Driver flags on Engine.testOptions: SetupExam sets 0x04 for a QA exam without lockdown.
    /// </summary>
    [Flags]
    public enum ModeOptions : long
    {
        ExamDebugging = 0x04,
        AllowInvalidDomainExam = 0x40
    }

    /// <summary>
    /// Device flags on Engine.compassOptions (ExamStartData.CompassOptions).
    /// </summary>
    [Flags]
    public enum CompassDeviceOptions : long
    {
        ReadOnlyMode = 0x01
    }
}
