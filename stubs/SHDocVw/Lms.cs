// Stand-in for the SCORM API object that an LMS's page puts in the browser window (script global
// "API" for SCORM 1.2, "API_1484_11" for SCORM 2004), held in memory: the learner's cmi data the
// LMS was given, the values the content sets, and what a commit or the end of the session stores.
using System.Collections.Generic;

namespace Lms
{
    public abstract class ScormSession
    {
        public enum eState { NotInitialized, Running, Terminated }

        /// <summary>The cmi data model as the content sees it: the learner's data, then what it sets.</summary>
        public readonly Dictionary<string, string> Values;
        /// <summary>What the LMS has stored: the values as they were at the last commit or finish.</summary>
        public readonly Dictionary<string, string> Stored = new Dictionary<string, string>();
        public eState State { get; private set; } = eState.NotInitialized;

        protected ScormSession(IDictionary<string, string> learner)
        {
            Values = new Dictionary<string, string>(learner);
        }

        protected string Begin(string p)
        {
            lock (Values)
            {
                if (State != eState.NotInitialized) return "false";
                State = eState.Running;
                return "true";
            }
        }

        protected string Get(string name)
        {
            lock (Values) return State == eState.Running && Values.TryGetValue(name, out var v) ? v : "";
        }

        protected string Set(string name, string value)
        {
            lock (Values)
            {
                if (State != eState.Running) return "false";
                Values[name] = value;
                return "true";
            }
        }

        protected string Store(string p)
        {
            lock (Values)
            {
                if (State != eState.Running) return "false";
                foreach (var kv in Values) Stored[kv.Key] = kv.Value;
                return "true";
            }
        }

        protected string End(string p)
        {
            lock (Values)
            {
                if (Store(p) != "true") return "false";
                State = eState.Terminated;
                return "true";
            }
        }
    }

    /// <summary>SCORM 1.2: the names of the API object.</summary>
    public class ScormApi12 : ScormSession
    {
        public ScormApi12(IDictionary<string, string> learner) : base(learner) { }
        public string LMSInitialize(string p) => Begin(p);
        public string LMSGetValue(string name) => Get(name);
        public string LMSSetValue(string name, string value) => Set(name, value);
        public string LMSCommit(string p) => Store(p);
        public string LMSFinish(string p) => End(p);
    }

    /// <summary>SCORM 2004: the names of the API_1484_11 object.</summary>
    public class ScormApi2004 : ScormSession
    {
        public ScormApi2004(IDictionary<string, string> learner) : base(learner) { }
        public string Initialize(string p) => Begin(p);
        public string GetValue(string name) => Get(name);
        public string SetValue(string name, string value) => Set(name, value);
        public string Commit(string p) => Store(p);
        public string Terminate(string p) => End(p);
    }
}
