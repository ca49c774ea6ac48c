// Stand-in for the SCORM API object that an LMS's page puts in the browser window (script global
// "API" for SCORM 1.2, "API_1484_11" for SCORM 2004). The LMS is the stand-in program
// stubs/AiccLms, which holds the session and its cmi data: each call goes there, and its answer
// is the call's result.
using System;
using System.Collections.Specialized;
using System.Net;
using System.Text;

namespace Lms
{
    public class ScormApi
    {
        private readonly string _Lms, _Session;

        internal ScormApi(string lms, string session)
        {
            _Lms = lms;
            _Session = session;
        }

        private string Call(string command, string name = "", string value = "")
        {
            using (var c = new WebClient { Proxy = null })
                return Encoding.UTF8.GetString(c.UploadValues(new Uri(new Uri(_Lms), "scorm/api"), new NameValueCollection { { "session_id", _Session }, { "command", command }, { "name", name }, { "value", value } }));
        }

        // SCORM 1.2
        public string LMSInitialize(string p) => Call("LMSInitialize");
        public string LMSGetValue(string name) => Call("LMSGetValue", name);
        public string LMSSetValue(string name, string value) => Call("LMSSetValue", name, value);
        public string LMSCommit(string p) => Call("LMSCommit");
        public string LMSFinish(string p) => Call("LMSFinish");

        // SCORM 2004
        public string Initialize(string p) => Call("Initialize");
        public string GetValue(string name) => Call("GetValue", name);
        public string SetValue(string name, string value) => Call("SetValue", name, value);
        public string Commit(string p) => Call("Commit");
        public string Terminate(string p) => Call("Terminate");
    }
}
