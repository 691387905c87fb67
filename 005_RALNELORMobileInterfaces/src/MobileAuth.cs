/*
 * Holds the outcome of a mobile sign-in as a mutable set of properties: identifiers, a token,
 * flags, error and display text, a permission map, an authentication time and the stepped login
 * state. The constructor sets starting values so a new instance reads as no service, request not
 * ok, no permissions and no authentication time. ICredentialService takes and returns instances of
 * this class when caching credentials.
 */
using System.Collections.Generic ;
using System ;

namespace RALNELOR.Mobile.Interfaces
{
    public class MobileAuth
    {
        public MobileAuth()
        {
            hasService = false ;
            reqOk = false ;
            // An empty dictionary instead of null lets a new instance be queried or filled without
            // a null check.
            Permissions = new Dictionary<string, bool>() ;
            // DateTime.MinValue marks that no authentication time has been recorded yet.
            AuthDate = DateTime.MinValue ;
        }
        public enum SteppedLoginState_Enum
        {
            /// <summary>
            /// Values start at 1 and the constructor leaves LoginState unset, so a new instance
            /// holds 0, which matches none of these members.
            /// </summary>
            Signup = 1, NeedAuthenticate = 2, ProfileLoggedIn = 3
        }

        
        #region Mobile Authorization 
        private int _cid;
        public int cid { get {return _cid;} set {_cid = value;} }
        private int _wid;
        public int wid { get {return _wid;} set {_wid = value;} }
        private string _dt;
        public string dt { get {return _dt;} set {_dt = value;} }
        private string _token;
        public string token { get {return _token;} set {_token = value;} }
        
        private bool _rt;
        public bool rt { get {return _rt;} set {_rt = value;} }
        private string _err;
        public string err { get {return _err;} set {_err = value;} }
        private bool _hasService;
        public bool hasService { get {return _hasService;} set {_hasService = value;} }
        private bool _reqOk;
        public bool reqOk { get {return _reqOk;} set {_reqOk = value;} }
        private string _SessionID;
        public string SessionID { get {return _SessionID;} set {_SessionID = value;} }
        private bool _EasyScan;
        public bool EasyScan { get {return _EasyScan;} set {_EasyScan = value;} }
        private Dictionary<string, bool> _Permissions;
        /// <summary>
        /// The setter can replace the whole map, including with null, so the constructor's empty
        /// dictionary is only assured until then.
        /// </summary>
        public Dictionary<string, bool> Permissions { get {return _Permissions;} set {_Permissions = value;} }
        private DateTime _AuthDate;
        public DateTime AuthDate { get {return _AuthDate;} set {_AuthDate = value;} }
        private string _DisplayMessage;
        public string DisplayMessage { get {return _DisplayMessage;} set {_DisplayMessage = value;} }
        private string _GotoURL;
        public string GotoURL { get {return _GotoURL;} set {_GotoURL = value;} }

        /// <summary>
        /// this contains the current state of the login process, whether to show login boxes, sign up, etc
        /// </summary>
        private SteppedLoginState_Enum _LoginState;
        public SteppedLoginState_Enum LoginState { get {return _LoginState;} set {_LoginState = value;} }

        #endregion
    }
}
