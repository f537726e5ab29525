/*
 * Replaces a directory user's certificates through the administration scripting API. Main checks
 * and unpacks the command-line arguments, copies the officer credentials and optional domain into
 * a sophos instance, and calls SetPassword. SetPassword does its work in this order: it
 * initializes the scripting base, authenticates the officer, and initializes the directory and
 * certificate objects. It then resolves the user's path through GetADSPath, collects every
 * certificate the user holds, detaches and deletes each one, and creates a new certificate
 * protected by the given password. A failing step ends the call with a string starting with
 * "ERROR" that carries the library's last error text, and success returns "OK".
 */
namespace ConsoleApplication1 {
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Runtime.CompilerServices;
    using System.Security.Cryptography.X509Certificates;
    using System.Text;
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;
    using Microsoft.VisualBasic.Devices;
    using Microsoft.VisualBasic.FileIO;
    using Microsoft.VisualBasic.MyServices;
    using Utimaco.SafeGuard.AdministrationConsole.Scripting;
    
    
    [StandardModule()]
    internal sealed class Module1 {
        
        /// <summary>
        /// Writes the result of SetPassword, or an error line, with Console.Write and no trailing
        /// newline; Main is void, so failure is visible only in the printed text.
        /// </summary>
        [STAThread()]
        public static void Main(string[] args) {
            ProjectData.ClearProjectError();
            try {
                // UBound gives the highest index, not the count, so 3 or 4 means four or five
                // arguments; for example, five arguments give UBound 4 and the fifth is taken as
                // the domain.
                if (((Information.UBound(args, 1) != 4) 
                            && (Information.UBound(args, 1) != 3))) {
                    Console.Write("Error Usage: setsophospassword UserCN(Base64Encoded) Password SophosAdminUser SophosAdminPassword (optional SophosDomain)");
                    return;
                }
                string sUserID;
                sophos mysophos = new sophos();
                
                // The user name arrives Base64-encoded and its bytes are read as UTF-8; text that
                // isn't valid Base64 throws a FormatException, which the catch below handles.
                sUserID = new System.Text.UTF8Encoding().GetString( System.Convert.FromBase64String(args[0]) );

                string sPassword = args[1];
                mysophos.sSophosAdminUser = args[2];
                mysophos.sSophosPassword = args[3];
                // Without a fifth argument the domain is set to empty rather than left at the
                // constructor's default.
                if ((Information.UBound(args, 1) == 4)) {
                    mysophos.sDomain = args[4];
                }
                else {
                    mysophos.sDomain = "";
                }
                // SetPassword reports failure through its returned text rather than by throwing,
                // so the result is written whatever it holds.
                string retval = mysophos.SetPassword(sUserID, sPassword);
                Console.Write(retval);
                if ((Information.Err().Number != 0)) {
                    Console.Write(("ERROR ---------- WARNING ERROR " + Information.Err().Description));
                    return;
                }
            }
            catch (Exception exc) {
                // SetProjectError loads the exception into the Err object so that its number and
                // description can be reported the same way as above.
                ProjectData.SetProjectError(exc);
                if ((Information.Err().Number != 0)) {
                    Console.Write(("ERROR ---------- WARNING ERROR " + Information.Err().Description));
                    ProjectData.ClearProjectError();
                    return;
                }
                ProjectData.ClearProjectError();
            }
        }
    }
    
    public class sophos {
        
        /// <summary>
        /// Scripting entry point; its Initialize and AuthenticateOfficer must succeed before the
        /// directory and certificate objects are used, and its GetLastError supplies the text of
        /// each error message.
        /// </summary>
        private Base Scripting;
        
        // Create an instance of the Directory object.
        private object ScriptingDirectory;
        
        /// <summary>
        /// Officer credentials passed to AuthenticateOfficer; Main overwrites the constructor
        /// defaults.
        /// </summary>
        internal string sSophosAdminUser;
        
        internal string sSophosPassword;
        
        internal string sDomain;
        
        private object adsDomain;
        
        private object adsMachine;
        
        /// <summary>
        /// Object type written back by both lookup methods; each lookup passes in whatever the
        /// previous one left here.
        /// </summary>
        private object adsType;
        
        /// <summary>
        /// Written back by GetADSPath's directory lookup and passed in again on the next lookup;
        /// its text is the path handed to SetPassword.
        /// </summary>
        private object adsUser;
        
        /// <summary>
        /// Receives the library's last error text; SetPassword's catch also reports it, so it may
        /// hold text from an earlier step.
        /// </summary>
        private string sError;
        
        internal string sResponseCode;
        
        internal int iChallengeFlags;
        
        internal System.DateTime tLastContact;
        
        /// <summary>
        /// Grows by one certificate ID plus CRLF per certificate found, so two certificates give
        /// "id1\r\nid2\r\n"; it is never reset, so repeated SetPassword calls on one instance keep
        /// appending.
        /// </summary>
        internal string sCertID;
        
        /// <summary>
        /// Grows by a Subject/Issuer/Serial entry per certificate, with no separator between
        /// certificates.
        /// </summary>
        internal string sCertInfo;
        
        /// <summary>
        /// Object written back by getObjectsADPfad's lookup and returned by it.
        /// </summary>
        internal object adsObject;
        
        internal object adsObj;
        
        /// <summary>
        /// Creates the scripting base and, from it, the directory object; the directory is typed as
        /// object, so its members are reached by late binding.
        /// </summary>
        public sophos() {
            this.Scripting = new Base();
            this.ScriptingDirectory = this.Scripting.CreateDirectoryClassInstance();
            this.sSophosAdminUser = "Administrator";
            this.sSophosPassword = "<password>";
            this.sDomain = "DC=qa,dc=example";
            this.sError = "";
            this.sCertID = "";
            this.sCertInfo = "";
        }
        
        /// <summary>
        /// Each step returns early with its own "ERROR" message when the library reports a nonzero
        /// code, and the new certificate is requested only after every old one has been detached
        /// and deleted.
        /// </summary>
        internal string SetPassword(string sUserID, string sPassword) {
            object asBytes = default(object);
            string strReturn = null;
            object iAvailableKeys = default(object);
            string subject = null;
            string issuer = null;
            string serial = null;
            object certstate = default(object);
            ProjectData.ClearProjectError();
            try {
                int iCertificatesAmount;
                string sThreadID = ("[" 
                            + (System.Threading.Thread.CurrentThread.ManagedThreadId + "]"));
                int index;
                int resp;
                Certificates myCertificates = this.Scripting.CreateCertificatesClassInstance();
                resp = this.Scripting.Initialize();
                if ((resp != 0)) {
                    strReturn = "ERROR Initializing Sophos Scripting, the LorviLin server must be installed on the same host as Sophos Enterprise Server version 5.4 or higher";
                    return strReturn;
                }
                resp = this.Scripting.AuthenticateOfficer(this.sSophosAdminUser, this.sSophosPassword, "");
                if ((resp != 0)) {
                    resp = ((int)(this.Scripting.GetLastError(ref this.sError)));
                    strReturn = ("ERROR Security Office Authentication Failed, " + this.sError);
                    return strReturn;
                }
                // The directory object is untyped, so Initialize is invoked by name at run time
                // and its result is converted to an int status.
                resp = Conversions.ToInteger(NewLateBinding.LateGet(this.ScriptingDirectory, null, "Initialize", new object[0], null, null, null));
                if ((resp != 0)) {
                    resp = ((int)(this.Scripting.GetLastError(ref this.sError)));
                    strReturn = ("ERROR Initializing Sophos Directory, " + this.sError);
                    return strReturn;
                }
                resp = ((int)(myCertificates.Initialize()));
                if ((resp != 0)) {
                    resp = ((int)(this.Scripting.GetLastError(ref this.sError)));
                    strReturn = ("ERROR Initializing Sophos Certificates, " + this.sError);
                    return strReturn;
                }
                // When the lookup fails this holds GetADSPath's error text rather than a path, and
                // that text is passed on as the user path.
                string pathName = this.GetADSPath(sUserID);
                iCertificatesAmount = 0;
                // Opens an enumeration of the user's certificates and reports how many there are
                // through the ref count; a count of zero skips collection and removal and goes
                // straight to creating a new certificate.
                resp = myCertificates.GetCertOfUserInitialize(pathName, ref iCertificatesAmount);
                if ((resp != 0)) {
                    resp = ((int)(this.Scripting.GetLastError(ref this.sError)));
                    strReturn = ("ERROR getting user certificate from Sophos server, " + this.sError);
                    return strReturn;
                }
                // Every certificate found is collected; all of them are detached and deleted below.
                List<string> certIDs = new List<string>();
                for (index = 0; (index < iCertificatesAmount); index = (index + 1)) {
                    // The ID from the previous pass is passed in by ref and replaced with the ID
                    // at this index.
                    string CertificateStr = Conversions.ToString(asBytes);
                    resp = ((int)(myCertificates.GetCertOfUserByIndex(index, ref CertificateStr)));
                    asBytes = CertificateStr;
                    if ((resp != 0)) {
                        resp = ((int)(this.Scripting.GetLastError(ref this.sError)));
                        strReturn = ("ERROR getting user certificate from Sophos server, " + this.sError);
                        return strReturn;
                    }
                    this.sCertID = Conversions.ToString(Operators.AddObject(this.sCertID, Operators.ConcatenateObject(asBytes, "\r\n")));
                    certIDs.Add(Conversions.ToString(asBytes));
                    string certificate = Conversions.ToString(asBytes);
                    // The state and key values from the previous certificate are passed in and
                    // overwritten with this certificate's; only subject, issuer and serial are
                    // kept.
                    CertificateStr = Conversions.ToString(certstate);
                    string availableKeys = Conversions.ToString(iAvailableKeys);
                    resp = ((int)(myCertificates.GetCertInfo(certificate, ref subject, ref issuer, ref serial, ref CertificateStr, ref availableKeys)));
                    iAvailableKeys = availableKeys;
                    certstate = CertificateStr;
                    this.sCertInfo = ((((this.sCertInfo + "Subject=" + subject) 
                                + (" Issuer=" + issuer)) 
                                + (" Serial=" + serial)));
                }
                // The enumeration is closed before any certificate is changed, and the removal
                // loop works from the collected IDs instead.
                resp = ((int)(myCertificates.GetCertOfUserFinalize()));
                foreach (string certID in certIDs) {
                    // Each certificate is detached from the user first and then removed from the
                    // database; a failure stops the loop and leaves the remaining certificates in
                    // place.
                    resp = ((int)(myCertificates.DetachCertFromUser(pathName, certID)));
                    if ((resp != 0)) {
                        resp = ((int)(this.Scripting.GetLastError(ref this.sError)));
                        strReturn = ("ERROR detaching certificate from user in Sophos server, " + this.sError);
                        return strReturn;
                    }
                    resp = ((int)(myCertificates.DeleteCertFromDB(certID)));
                    if ((resp != 0)) {
                        resp = ((int)(this.Scripting.GetLastError(ref this.sError)));
                        strReturn = ("ERROR deleting certificate in Sophos server, " + this.sError);
                        return strReturn;
                    }
                }
                // A new certificate protected by the given password is created only after the old
                // ones are gone. A failure here leaves the user without a certificate.
                resp = ((int)(myCertificates.CreateAndAssignCertForUser(pathName, sPassword)));
                if ((resp != 0)) {
                    resp = ((int)(this.Scripting.GetLastError(ref this.sError)));
                    strReturn = ("ERROR creating and assigning new certificate in Sophos server, " + this.sError);
                    return strReturn;
                }
                strReturn = "OK";
            }
            catch (Exception exc) {
                // The reported text is sError, the last library error, not the exception's own
                // message.
                ProjectData.SetProjectError(exc);
                if ((Information.Err().Number != 0)) {
                    strReturn = ("ERROR ---------- WARNING ERROR " + this.sError);
                    ProjectData.ClearProjectError();
                    return strReturn;
                }
                ProjectData.ClearProjectError();
            }
            // Reached with "OK", or with null when the catch finds no error number.
            return strReturn;
        }
        
        /// <summary>
        /// Looks the name up through the directory's GetOneObject and returns the found object's
        /// path from adsUser; a nonzero lookup status returns an "ERROR looking up host" string in
        /// place of a path.
        /// </summary>
        public string GetADSPath(string strName) {
            object[] lateArgs = new object[] {
                        strName, 
                        "", 
                        0, 
                        RuntimeHelpers.GetObjectValue(this.adsUser), 
                        RuntimeHelpers.GetObjectValue(this.adsType)};
            // Marks which arguments may be copied back as ByRef: the name and the two output
            // slots; the binder updates these flags during the call, so each is checked before its
            // element is copied back.
            bool[] copyBack = new bool[] {
                        true, 
                        false, 
                        false, 
                        true, 
                        true};
            object result = NewLateBinding.LateGet(this.ScriptingDirectory, null, "GetOneObject", lateArgs, null, null, copyBack);
            if (copyBack[0]) {
                strName = ((string)(Conversions.ChangeType(RuntimeHelpers.GetObjectValue(lateArgs[0]), typeof(string))));
            }
            if (copyBack[3]) {
                this.adsUser = RuntimeHelpers.GetObjectValue(lateArgs[3]);
            }
            if (copyBack[4]) {
                this.adsType = RuntimeHelpers.GetObjectValue(lateArgs[4]);
            }
            int resp = Conversions.ToInteger(result);
            if ((resp != 0)) {
                resp = ((int)(this.Scripting.GetLastError(ref this.sError)));
                return "ERROR looking up host, " + this.sError;
            }
            string pathName = Conversions.ToString(this.adsUser);
            return pathName;
        }
        
        /// <summary>
        /// Runs the same GetOneObject lookup as GetADSPath, but the caller supplies name, start
        /// path and filter, with the start path passed second and the filter third, and all five
        /// arguments may be copied back.
        /// </summary>
        public object getObjectsADPfad(object argument, object Filter, object startpfad) {
            object[] lateArgs = new object[] {
                        RuntimeHelpers.GetObjectValue(argument), 
                        RuntimeHelpers.GetObjectValue(startpfad), 
                        RuntimeHelpers.GetObjectValue(Filter), 
                        RuntimeHelpers.GetObjectValue(this.adsObject), 
                        RuntimeHelpers.GetObjectValue(this.adsType)};
            bool[] copyBack = new bool[] {
                        true, 
                        true, 
                        true, 
                        true, 
                        true};
            object result = NewLateBinding.LateGet(this.ScriptingDirectory, null, "GetOneObject", lateArgs, null, null, copyBack);
            if (copyBack[0]) {
                argument = RuntimeHelpers.GetObjectValue(lateArgs[0]);
            }
            if (copyBack[1]) {
                startpfad = RuntimeHelpers.GetObjectValue(lateArgs[1]);
            }
            if (copyBack[2]) {
                Filter = RuntimeHelpers.GetObjectValue(lateArgs[2]);
            }
            if (copyBack[3]) {
                this.adsObject = RuntimeHelpers.GetObjectValue(lateArgs[3]);
            }
            if (copyBack[4]) {
                this.adsType = RuntimeHelpers.GetObjectValue(lateArgs[4]);
            }
            // A nonzero status yields an error string in place of the object left in adsObject.
            int resp = Conversions.ToInteger(result);
            if ((resp != 0)) {
                resp = ((int)(this.Scripting.GetLastError(ref this.sError)));
                return "ERROR searching AD info in Sophos Server, " + this.sError;
            }
            object pathName = RuntimeHelpers.GetObjectValue(this.adsObject);
            return pathName;
        }
    }
}
