/*
 * Reads and changes the logon account of a named Windows service through WMI, either directly or
 * by handing the work to a separately started, elevated process. GetCredential and SetCredential
 * both require ServiceName to be set first, and address the service through a WQL query or object
 * path built with EscapeWmiString. SetCredential maps the numeric result of the WMI Change call
 * through GetErrorMessage and throws WindowsServiceException for any nonzero code.
 * SetCredentialInUAC writes the credential to a temporary XML file with SerializeCredential,
 * starts the given executable with the service name and file path as arguments, and deletes the
 * file afterwards. DeserializeCredential reads such a file back.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Management;
using System.Reflection;
using System.Xml.Serialization;

namespace ElvaRia.Upload.Components.Controller.WindowsService
{
    /// <summary>
    /// Account name and password pair that XmlSerializer can handle, because it has a public
    /// parameterless constructor and public read-write properties; the static presets below are not
    /// serialized.
    /// </summary>
    [Serializable]
    public class ServiceStartCredential
    {
        public string UserName { get; set; }
        public string Password { get; set; }

        /// <summary>
        /// Presets for the built-in service accounts, each with an empty password.
        /// </summary>
        public static ServiceStartCredential LocalService = new ServiceStartCredential() { UserName = "LocalService",    Password = string.Empty };
        public static ServiceStartCredential NetworkService = new ServiceStartCredential() { UserName = "NetworkService",  Password = string.Empty };
        public static ServiceStartCredential LocalSystem = new ServiceStartCredential() { UserName = "LocalSystem",     Password = string.Empty };
    }

    public class WindowsServiceManager
    {
        /// <summary>
        /// Names of the two arguments that SetCredentialInUAC passes to the process it starts.
        /// </summary>
        public const string CMD_PARA_SERVICE_NAME = "-servicename";
        public const string CMD_PARA_CREDENTIAL_FILE_PATH = "-servicecredential";
        public string ServiceName { get; set; }

        public WindowsServiceManager()
        {

        }

        public WindowsServiceManager(string serviceName)
        {
            ServiceName = serviceName;
        }

        #region Error Code
        /// <summary>
        /// Turns a WMI Win32_Service method result into text: 0 gives null, meaning success, 1 to
        /// 24 give a fixed message, and any other code gives an empty string, which SetCredential
        /// still treats as a failure because only null counts as success.
        /// </summary>
        private static string GetErrorMessage(int errorCode)
        {
            string errorMessage = null;
            switch (errorCode)
            {
                case 1:
                    errorMessage = "Not Supported";
                    break;
                case 2:
                    errorMessage = "Access Denied";
                    break;
                case 3:
                    errorMessage = "Dependent Services Running";
                    break;
                case 4:
                    errorMessage = "Invalid Service Control";
                    break;
                case 5:
                    errorMessage = "Service Cannot Accept Control";
                    break;
                case 6:
                    errorMessage = "Service Not Active";
                    break;
                case 7:
                    errorMessage = "Service Request Timeout";
                    break;
                case 8:
                    errorMessage = "Unknown Failure";
                    break;
                case 9:
                    errorMessage = "Path Not Found";
                    break;
                case 10:
                    errorMessage = "Service Already Running";
                    break;
                case 11:
                    errorMessage = "Service Database Locked";
                    break;
                case 12:
                    errorMessage = "Service Dependency Deleted";
                    break;
                case 13:
                    errorMessage = "Service Dependency Failure";
                    break;
                case 14:
                    errorMessage = "Service Disabled";
                    break;
                case 15:
                    errorMessage = "Service Logon Failure";
                    break;
                case 16:
                    errorMessage = "Service Marked For Deletion";
                    break;
                case 17:
                    errorMessage = "Service No Thread";
                    break;
                case 18:
                    errorMessage = "Status Circular Dependency";
                    break;
                case 19:
                    errorMessage = "Status Duplicate Name";
                    break;
                case 20:
                    errorMessage = "Status Invalid Name";
                    break;
                case 21:
                    errorMessage = "Status Invalid Parameter";
                    break;
                case 22:
                    errorMessage = "Status Invalid Service Account";
                    break;
                case 23:
                    errorMessage = "Status Service Exists";
                    break;
                case 24:
                    errorMessage = "Service Already Paused";
                    break;
                case 0:
                    break;
                default:
                    errorMessage = string.Empty;
                    break;
            }

            return errorMessage;
        }
        #endregion

        /// <summary>
        /// Doubles each backslash and puts a backslash before each single quote, so the name can
        /// sit inside a quoted WQL literal; for example a'b becomes a\'b. It throws on null, so
        /// callers check ServiceName first.
        /// </summary>
        private static string EscapeWmiString(string value)
        {
            return value.Replace("\\", "\\\\").Replace("'", "\\'");
        }

        public ServiceStartCredential GetCredential()
        {
            if (string.IsNullOrEmpty(ServiceName))
            {
                throw new ArgumentException("No service info is provided.");
            }

            // Queries by name, then checks each returned object for exact string equality before
            // using it.
            using (var mos = new ManagementObjectSearcher(new SelectQuery(string.Format("select * from Win32_Service where name='{0}'", EscapeWmiString(ServiceName)))))
            {
                foreach (ManagementObject o in mos.Get())
                {
                    string name = (string)o["name"];
                    if (!string.IsNullOrEmpty(name))
                    {
                        if (name == ServiceName)
                        {
                            // Only the start account is read; Password is left null, and the
                            // method returns null when no service matches.
                            return new ServiceStartCredential()
                            {
                                UserName = (string)o["startname"]
                            };
                        }
                    }
                }
            }
            return null;
        }

        public void SetCredential(ServiceStartCredential credential)
        {
            if (string.IsNullOrEmpty(ServiceName))
            {
                throw new ArgumentException("No service info is provided.");
            }

            int ret = 0;
            using (var m_service = new ManagementObject(new ManagementPath(string.Format("Win32_Service.Name='{0}'", EscapeWmiString(ServiceName)))))
            {
                // Change takes eleven arguments, of which the seventh and eighth are the start
                // account and its password; the null arguments leave those other settings
                // unchanged.
                var objWighPara = m_service.InvokeMethod("Change", new object[] { null, null, null, null, null, null, credential.UserName, credential.Password, null, null, null });
                // If no result comes back, or the result does not parse as an integer, ret stays 0
                // and the call counts as success.
                if (objWighPara != null)
                {
                    int.TryParse(objWighPara.ToString(), out ret);
                }
            }

            string errorMessage = GetErrorMessage(ret);
            // The message is null only for code 0; for example, a result of 2 throws with
            // ErrorCode 2 and "Access Denied".
            if (errorMessage != null)
            {
                throw new WindowsServiceException() { ErrorCode = ret, ErrorMessage = errorMessage };
            }
        }

        public bool SetCredentialInUAC(ServiceStartCredential credential, string processFilePath)
        {
            int exitCode = 0;
            // The file is created before the try block, so if serialization fails there is no file
            // to delete.
            string serializedFilePath = SerializeCredential(credential);
            try
            {
                // Each embedded double quote gets a backslash, so the service name stays a single
                // quoted argument.
                string serviceNameArgument = (ServiceName ?? string.Empty).Replace("\"", "\\\"");

                ProcessStartInfo info = new ProcessStartInfo();
                // The runas verb only takes effect through the shell, which asks the user for
                // elevation; the working directory is this assembly's folder.
                info.UseShellExecute = true;
                info.WorkingDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                info.FileName = processFilePath;
                info.Verb = "runas";
                // For a service named Foo the arguments read "-servicename":"Foo"
                // "-servicecredential":"<temp file path>".
                info.Arguments = string.Format("\"{0}\":\"{1}\" \"{2}\":\"{3}\"", CMD_PARA_SERVICE_NAME, serviceNameArgument, CMD_PARA_CREDENTIAL_FILE_PATH, serializedFilePath);

                using (var p = Process.Start(info))
                {
                    // Blocks until the started process ends; an exit code of 0 is the only sign of
                    // success.
                    p.WaitForExit();
                    exitCode = p.ExitCode;
                }
            }
            finally
            {
                try
                {
                    // This runs even when starting the process throws, so the file holding the
                    // password is still removed; delete errors are swallowed and do not change the
                    // result.
                    File.Delete(serializedFilePath);
                }
                catch { }
            }

            return (exitCode == 0);
        }

        public string SerializeCredential(ServiceStartCredential credential)
        {
            // Each call writes a new file, named by a fresh GUID, in the user's temp folder; the
            // caller owns that file and must delete it.
            string filePath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() + ".tmp");
            var serializer = new XmlSerializer(typeof(ServiceStartCredential));
            using (var fs = new FileStream(filePath, FileMode.Create, FileAccess.ReadWrite))
            {
                serializer.Serialize(fs, credential);
            }
            return filePath;
        }

        public ServiceStartCredential DeserializeCredential(string serializedFilePath)
        {
            ServiceStartCredential credential = null;
            var serializer = new XmlSerializer(typeof(ServiceStartCredential));
            // Throws if the file is missing; this method does not delete the file.
            using (var fs = new FileStream(serializedFilePath, FileMode.Open, FileAccess.Read))
            {
                credential = (ServiceStartCredential)serializer.Deserialize(fs);
            }
            return credential;
        }
    }
}
