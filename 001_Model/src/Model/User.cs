/*
 * Plain data holder for one user record: each property reads and writes its own backing field with
 * no checks, so any value, including null strings or negative numbers, is kept exactly as given.
 */
namespace Model
{
    public class User
    {
        /// <summary>
        /// Starts at 0 until set, as do the three other int fields.
        /// </summary>
        int autoid;
        public int AutoID
        {
            get { return autoid; }
            set { autoid = value; }
        }
        string userid;
        public string UserID
        {
            get { return userid; }
            set { userid = value; }
        }
        string userpsw;
        public string UserPsw
        {
            get { return userpsw; }
            set { userpsw = value; }
        }
        string pswqst;
        public string PswQst
        {
            get { return pswqst; }
            set { pswqst = value; }
        }
        string pswasw;
        public string PswAsw
        {
            get { return pswasw; }
            set { pswasw = value; }
        }
        int settingpms;
        public int SettingPms
        {
            get { return settingpms; }
            set { settingpms = value; }
        }
        int teampms;
        public int TeamPms
        {
            get { return teampms; }
            set { teampms = value; }
        }
        int operatorpms;
        public int OperatorPms
        {
            get { return operatorpms; }
            set { operatorpms = value; }
        }

        /// <summary>
        /// Returns UserID, so a User placed in a list control or printed shows that string; if
        /// UserID was never set, this returns null.
        /// </summary>
        public override string ToString()
        {
            return this.UserID;
        }
    }
}
