using System;
using System.IO;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using System.Xml.XPath;
using Microsoft.Win32;
using System.Runtime.InteropServices;
using Connapi30;
using devtools;
using Aldavo.Common;
using Aldavo.Common.DataTypes;
using Aldavo.PhoneComm;

namespace Aldavo.PhoneComm.Device
{
	public class Device:IDevice
	{
		private static ICONA30DeviceMgmt s_connapi = null;
		private static ICONA30FileSys s_filesys = null;
		public IntPtr m_hFileSys = IntPtr.Zero;
		
		// device info
		private CONAPI_DEVICE m_device;

		// Empty if device is offline
		private Dictionary<int, CONAPI_CONNECTION_INFO> m_connectionInfos;

		private bool m_fileSystemOpen = false;
		private string m_clientInfo = null;
        private string m_MobileClientVersion = null;
		private string m_familyUid = null;
		private string m_deviceModel = null;
		private string m_SSID = null;
		private string m_versionInfo = null;
		private string m_deviceInfo = null;
		private string m_networkInfo = null;
        private List<MemoryStatus> m_memoryStatuses = null;

		public delegate void FileOperationListener(ref bool requestCancel,uint dwFunction,uint dwState,uint dwTransferredBytes, uint dwAllBytes);		
		public event FileOperationListener FileOperations;

        // File operations callback
		private CONA30FileSys_NotifyCallback m_fileOperationNtf = null;
        private static event FileOperationListener CONAFileOperationsCallback;
		// This device's handler on the static event, which holds the device only weakly
		private FileOperationListener m_fileOperationsForward = null;
		private string m_themeFileName = string.Empty;
		
		private EDeviceValidity m_deviceValidity = EDeviceValidity.Online;
		
        private static uint OnCONAFileOperationNtf(uint dwFunction,uint dwState,uint dwTransferred, uint dwAll) 
        {
            bool requestCancel = false; 
            if( PhoneComm.IsShuttingDown ) 
            {
                requestCancel = true; 
            }
            
            if( null != CONAFileOperationsCallback ) 
            {
                    CONAFileOperationsCallback( ref  requestCancel,dwFunction, dwState, dwTransferred, dwAll); 
            }
            
            if( requestCancel == true ) 
            {
                    return (uint)PCCSErrors.ECONA_CANCELLED; 
            }
            return (uint)PCCSErrors.CONA_OK; 
        }
        
       	private void InitializeConnapi()
		{
			if( null == s_connapi ) 
			{
				s_connapi = CONA30DeviceMgmt.GetInstance();
			}
            if( null == s_filesys) 
            {
			    s_filesys = CONA30FileSys.GetInstance();
            }
		}

        public Device(CONAPI_DEVICE dev, List<CONAPI_CONNECTION_INFO> conns)
		{
            TRACE.START(this);

			InitializeConnapi();

			PCCSErrors status = PCCSErrors.CONA_OK;

			m_device = dev;
			// Assume online device
			m_connectionInfos = new Dictionary<int, CONAPI_CONNECTION_INFO>();
			foreach(CONAPI_CONNECTION_INFO ci in conns) 
			{
				if(!m_connectionInfos.ContainsKey((int)ci.dwMedia)) 
				{
					m_connectionInfos.Add((int)ci.dwMedia,ci);
				}
			}

			uint dwMode = 1;
			uint dwCompatibility = 0;
			unsafe 
			{
				fixed (IntPtr* phFileSys = &m_hFileSys)
				{
                    TRACE.LINE("Opening connection to: (IMEI)" + m_device.pstrSerialNumber);
					status = (PCCSErrors)s_filesys.OpenFS(m_device.pstrSerialNumber, &dwMode, phFileSys, &dwCompatibility);
					if(PCCSErrors.CONA_OK == status) 
					{
						m_fileSystemOpen = true;
						m_fileOperationNtf = new CONA30FileSys_NotifyCallback(OnCONAFileOperationNtf);
						s_filesys.RegisterNotifyCallback(m_hFileSys, 0u, m_fileOperationNtf);
						// Through a weak reference, so that a discarded device is still finalized
						// and its file system closed.
						WeakReference weakDevice = new WeakReference(this);
						m_fileOperationsForward = delegate(ref bool requestCancel, uint dwFunction, uint dwState, uint dwTransferredBytes, uint dwAllBytes)
						{
							Device device = weakDevice.Target as Device;
							if(null != device)
							{
								device.Device_FileOperations(ref requestCancel, dwFunction, dwState, dwTransferredBytes, dwAllBytes);
							}
						};
						CONAFileOperationsCallback += m_fileOperationsForward;
					} 
					if (PCCSErrors.CONA_OK != status) 
					{
                        TRACE.LINE("Failed to open file system. FileSys open status " + status.ToString());
					}
				}
				TRACE.END(this);
			}

		}

		public Device(string strSerialNumber, string strFriendlyName, string strModel,
                string strClientInfo, string strNetworkInfo, string strFamilyUid, 
                string strVersionInfo, bool fileSystemStatus, string strThemeFileName)
		{
            TRACE.START(this);

			InitializeConnapi();

			m_device = new CONAPI_DEVICE();
			m_device.pstrSerialNumber = strSerialNumber;
			m_device.pstrFriendlyName = strFriendlyName;
			m_device.pstrModel = strModel;
			m_device.dwNumberOfItems = 0;
			m_device.pItems = IntPtr.Zero;

			m_clientInfo = strClientInfo;
			m_networkInfo = strNetworkInfo;
			m_familyUid = strFamilyUid;
			m_versionInfo = strVersionInfo;

			// Assume offline device
			m_connectionInfos = null;
			m_fileSystemOpen = fileSystemStatus;

			m_themeFileName = strThemeFileName;
            TRACE.END(this);
		}

		public Device(string strSerialNumber, string strFriendlyName, string strModel,
            string strClientInfo, string strNetworkInfo, string strFamilyUid, string strVersionInfo, 
            Dictionary<int, CONAPI_CONNECTION_INFO> connectionInfos)
		{
            TRACE.START(this);

			InitializeConnapi();

			m_device = new CONAPI_DEVICE();
			m_device.pstrSerialNumber = strSerialNumber;
			m_device.pstrFriendlyName = strFriendlyName;
			m_device.pstrModel = strModel;
			m_device.dwNumberOfItems = 0;
			m_device.pItems = IntPtr.Zero;

			m_clientInfo = strClientInfo;
			m_networkInfo = strNetworkInfo;
			m_familyUid = strFamilyUid;
			m_versionInfo = strVersionInfo;
			m_connectionInfos = connectionInfos;

            TRACE.END(this);
		}

		~Device()
		{
			TRACE.START(this);

			if(!m_hFileSys.Equals(IntPtr.Zero)) 
			{
				CONAFileOperationsCallback -= m_fileOperationsForward;
				s_filesys.RegisterNotifyCallback(m_hFileSys, 1u, m_fileOperationNtf);
				unsafe 
				{
					fixed (IntPtr* phFileSys = &m_hFileSys)
					{
						s_filesys.CloseFS(phFileSys);
						m_hFileSys = IntPtr.Zero;
					}
				}
			}
			TRACE.END(this);
		}
		
		private void Device_FileOperations(ref bool requestCancel,uint dwFunction, uint dwState, uint dwTransferredBytes, uint dwAllBytes)
		{
			try {
				if(null != FileOperations)
				{
					FileOperations(ref requestCancel, dwFunction, dwState, dwTransferredBytes, dwAllBytes);
				}
			} catch {}
		}

		/// <summary>
		/// Get device serial number
		/// </summary>
		public string SerialNumber
		{
			get{ return m_device.pstrSerialNumber;}
		}

		/// <summary>
		/// Get device friendly name
		/// </summary>
		public string FriendlyName
		{
			get{ return m_device.pstrFriendlyName;}
		}

		/// <summary>
		/// Rename device (friendlyname)
		/// </summary>
		/// <param name="strFriendlyName">new friendlyname</param>
		public PCCSErrors SetFriendlyName(string strFriendlyName)
		{
			if(! IsConnected)
				throw new OperationInvalidInOfflineException();

			// CONNAPI
			ICONA30DeviceMgmt devmgmt = CONA30DeviceMgmt.GetInstance();
			PCCSErrors status = (PCCSErrors)devmgmt.RenameFriendlyName(PhoneComm.s_hDeviceMgmt, SerialNumber, strFriendlyName);
			return status;
		}

		/// <summary>
		/// Get device model name
		/// </summary>
		public string Model
		{
			get{ return m_device.pstrModel;}
		}

		/// <summary>
		/// Get device media types
		/// </summary>
		public List<int> MediaTypes
		{
			get{
				List<int> ret = new List<int>();
				int media = 1;
				if(null == m_connectionInfos)
				{
					ret.Add(media);
				}
				else
				{
					foreach(KeyValuePair<int, CONAPI_CONNECTION_INFO> item in m_connectionInfos)
					{
						media = item.Key;
						ret.Add(media);
					}
				}
				return ret;
			}
		}

		/// <summary>
		/// Get device validity.
		/// </summary>
		public EDeviceValidity DeviceValidity
		{
			get
            { 
                return m_deviceValidity;
            }
			set
            { 
                m_deviceValidity = value;
            }
		}

        #region Device sanity check

        /// <summary>
		/// Check is file system open, versioninfo, clientinfo and networkinfo given results as wanted and return results
		/// </summary>
		/// <returns>Returns if everything went well</returns>
		public AldavoError DoSanityCheck()
		{
            AldavoError ec = 0;

			// If device is online but fileSys is not open, Write access to device might not be possible
			if(!IsFileSystemOpen)
			{
				return AldavoError.ERR_SANITY_CHECK_FILE_SYSTEM;
			}
			if( !IsCatalogsCompatible ) 
			{
				if(DeviceValidity == EDeviceValidity.Offline) 
				{
                    ec = AldavoError.ERR_SANITY_CHECK_OFFLINE;
				} 
				else 
				{
                    ec = AldavoError.ERR_SANITY_CHECK_NOT_CATALOGS_COMPATIBLE;
				}
			} 
			else 
			{
				string networkInfo = NetworkInfo;
                if (networkInfo.Contains("error"))
                {
                    ec = AldavoError.ERR_SANITY_CHECK_NETWORKINFO_ERROR;
                }
                else
                {
                    NetworkInfoParser parser = new NetworkInfoParser(this);
                    if (!parser.ParseInfo(networkInfo))
                    {
                        ec = AldavoError.ERR_SANITY_CHECK_NETWORKINFO;
                    }
                }

				if(AldavoError.CDRET_OK == ec)
                {
					string sClientInfo = ClientInfo;
                    ClientInfoParser clientInfoParser = new ClientInfoParser(this);
					if( !clientInfoParser.ParseInfo(sClientInfo) )
                    {
                        ec = AldavoError.ERR_SANITY_CHECK_CLIENTINFO;
                    }
                }
            }
            return ec;
        }

		/// <summary>
		/// Get device connected state
		/// </summary>
		public bool IsConnected
		{
			get{ return !(null == m_connectionInfos);}
		}

		/// <summary>
		/// Get device filesystem open state
		/// </summary>
		public bool IsFileSystemOpen 
		{
			get{ return m_fileSystemOpen;}
		}
		
		/// <summary>
		/// Resets cached versionInfo
		/// </summary>
		public void ResetInfos()
		{
			m_clientInfo = null; 
			m_networkInfo = null;
			m_versionInfo = null;
			m_MobileClientVersion = null;
		}

		/// <summary>
		/// Get device filename of current theme file
		/// </summary>
		public string ThemeFileName
		{
			get{ return m_themeFileName;}
			set{ m_themeFileName = value;}
		}

		/// <summary>
		/// Set device state to offline
		/// </summary>
		public void SetDisconnected()
		{
			m_connectionInfos = null;
		}


		#endregion
		/// <summary>
		/// Downloads purchase history database file from device.
		/// </summary>
		/// <param name="strHistoryFilePath">File syste path where the history file should be saved.</param>
		/// <returns>CONAPI error code</returns>
		public uint GetPurchaseHistoryFromDevice(string strHistoryFilePath)
		{
			return ExecutePurchaseHistorySync(strHistoryFilePath,"toPC");
		}

		/// <summary>
		/// Updates purchase history database file to device.
		/// </summary>
		/// <param name="historyFilePath">File syste path to the history file of which should be copied to the device.</param>
		/// <returns>CONAPI error code</returns>
		public uint SetPurchaseHistoryToDevice(string strHistoryFilePath)
		{
			return ExecutePurchaseHistorySync(strHistoryFilePath,"toDevice");
		}

		/// <summary>
		/// Executes the sync purchase history process.
		/// </summary>
		/// <param name="historyFilePath">File syste path where the history file should be saved.</param>
		/// <param name="strDirection">Transfer direction, values 'toPC' and 'toDevice'.</param>
		/// <returns>API error code</returns>
		private uint ExecutePurchaseHistorySync(string strHistoryFilePath, string strDirection)
		{
			TRACE.START(this);

			if(!IsConnected) 
				throw new OperationInvalidInOfflineException();

			Dictionary<string,string> paths = DevicePaths();
			string strDevicePath = "\\\\" + paths["PhoneMemoryRoot"].ToString();

			string strXmlQueryRet = string.Empty;

			string strHistoryFilePathFolder = strHistoryFilePath.Substring(0, strHistoryFilePath.LastIndexOf("\\") + 1); 
			string strHistoryFilePathFilename = strHistoryFilePath.Substring(strHistoryFilePath.LastIndexOf("\\") + 1); 
			if(!Directory.Exists(strHistoryFilePathFolder)) 
			{
				Directory.CreateDirectory(strHistoryFilePathFolder);
			}

			catalogs.StartTransfer st = new Aldavo.PhoneComm.Device.catalogs.StartTransfer(strDevicePath + strHistoryFilePathFilename, "syncpurchasehistory", strDirection, null, null, 0);
			RunCatalogsRequest(st, ref strXmlQueryRet);
			
			// Suppresses message box
			uint dwCompatibility = (uint)(/* CONA_NO_UI */(1 << 4)) ;
			PCCSErrors enStatus = PCCSErrors.CONA_OK;


			if("toPC" == strDirection) //from device to PC 
			{
				// Prioritize more on compatibility mode, unless someone said we don't need it
				dwCompatibility |= /* CONA_COMPATIBILITY_PC_TO_DIR*/(1 << 1);
				// Copy history file from device to PC 
				enStatus = (PCCSErrors)s_filesys.CopyFile(this.m_hFileSys, dwCompatibility, strHistoryFilePathFilename, strDevicePath, strHistoryFilePathFolder);
			}
				
			if("toDevice" == strDirection)
			{
				// Prioritize more on compatibility mode, unless someone said we don't need it
				dwCompatibility |= /* CONA_COMPATIBILITY_DIR_TO_PC*/ (1 << 2);
				// Copy history file from pc to device
				enStatus = (PCCSErrors)s_filesys.CopyFile(this.m_hFileSys, dwCompatibility, strHistoryFilePathFilename, strHistoryFilePathFolder, strDevicePath);
			}


			if(-1 != st.OperationId) 
			{
				catalogs.EndTransfer ei = new catalogs.EndTransfer(st.OperationId);
				RunCatalogsRequest(ei, ref strXmlQueryRet);
			}

			TRACE.END(this);
			return (uint)enStatus; // Contains now possible CONAPI-level error
		}


		/// <summary>
		/// Downloads a DRM object in the given uri from a device.
		/// </summary>
		/// <param name="uri">Object uri</param>
		/// <param name="mimeType">Object mime type</param>
		/// <exception cref="OperationInvalidInOfflineException">Throws exception if device connection is off-fanctional.</exception>
		/// <returns>Status code from CONAPI.</returns>
		public uint DownloadDRM(string strUri, string strMimeType) 
		{
			TRACE.START(this);
			if(!IsConnected) 
				throw new OperationInvalidInOfflineException();

			string strXmlQueryRet = null;
			catalogs.DRMDownload drm = new Aldavo.PhoneComm.Device.catalogs.DRMDownload(strUri, strMimeType);
			uint enStatus = RunCatalogsRequest(drm, ref strXmlQueryRet);
			TRACE.END(this);
			return enStatus;
		}
		/// <summary>
		/// Sets the given device downloaded file as device wallpaper.
		/// </summary>
		/// <param name="strDevicePath">Device path of already downloaded file containing the wallpaper.</param>
		/// <returns>Status code from CONAPI.</returns>
		public uint SetWallpaper(string strDevicePath) 
		{
			return ExecuteSetAsAction("wallpaper", strDevicePath);
		}

		/// <summary>
		/// Sets the given device downloaded file as device ringtone.
		/// </summary>
		/// <param name="strDevicePath">Device path of already downloaded file containing the ringtone.</param>
		/// <returns>Status code from CONAPI.</returns>
		public uint SetRingtone(string strDevicePath) 
		{
			return ExecuteSetAsAction("ringtone", strDevicePath);
		}

		/// <summary>
		/// Sets the given theme as device theme.
		/// </summary>
		/// <param name="strThemeName">Name of the theme.</param>
		/// <returns>Status code from CONAPI.</returns>
		public uint SetTheme(string strThemeName) 
		{
			return ExecuteSetAsAction("theme", strThemeName);
		}

		/// <summary>
		/// Sets the given device downloaded file as device wallpaper.
		/// </summary>
		/// <param name="strDevicePath">Device path of already downloaded file containing the wallpaper.</param>
		/// <returns>Status code from CONAPI.</returns>
		private uint ExecuteSetAsAction(string strSetAsOption, string strDevicePath)
		{
			TRACE.START(this);

			if(!IsConnected) 
				throw new OperationInvalidInOfflineException();

			string strXmlQueryRet = null;

			// Set file as wallpaper/ringtone
			catalogs.SetAs sa = new Aldavo.PhoneComm.Device.catalogs.SetAs(strSetAsOption, strDevicePath);
			uint enStatus = RunCatalogsRequest(sa, ref strXmlQueryRet);
			TRACE.END(this);
			return enStatus;
		}

		/// <summary>
		/// Is device known to be compatible with Catalogs data
		/// </summary>
		public bool IsCatalogsCompatible
		{
			get
			{ 
				if(null == m_versionInfo)
				{
					GetVersionInfo();
				}
				if( null != m_versionInfo && !m_versionInfo.Equals(string.Empty))
				{
					DeviceValidity = EDeviceValidity.Catalogs;
					return true;
				}
				return false;
			}
		}

		/// <summary>
		/// Is MobileClient responding to queries.
		/// </summary>
		/// <returns>Returns Mobile Client responding state.</returns>
		public bool IsMobileClientResponding()
		{
			string tmpVersionInfo = m_versionInfo;
			m_versionInfo = null;
			try 
			{
				GetVersionInfo();
			} catch(Exception) {
				m_versionInfo = tmpVersionInfo;
				return false;
			}
			if( null != m_versionInfo && !m_versionInfo.Equals(string.Empty))
			{
				return true;
			}
			return false;
		}


		/// <summary>
		/// Is device is NSeries device
		/// </summary>
		public bool IsNSeriesDevice
		{
			get
			{ 
				if(null == m_deviceModel)
				{
					if(null == m_clientInfo)
					{
						GetClientInfo();
					}
					ClientInfoParser parser = new ClientInfoParser(this);
					parser.ParseInfo(m_clientInfo);
				}
				if(null == m_deviceModel || !m_deviceModel.StartsWith("NokiaN"))
					return false;
				return true;
			}
		}

        private const int DefaultPollDelayMilliseconds = 200;
		
        public uint ExecuteRequest(catalogs.BaseCatalogComm commReq, int suggestedDelayInMilliseconds)
		{
            TRACE.START(this);

            PCCSErrors status = PCCSErrors.CONA_OK;
            bool pollingTimedOut = false;

            if (!IsConnected)
            { 
                return (uint)PCCSErrors.ECONA_DEVICE_NOT_FOUND;
            }

            int pollDelayMilliseconds = (-1 != suggestedDelayInMilliseconds) ? suggestedDelayInMilliseconds: DefaultPollDelayMilliseconds;

			string queryResponse = null;

            try
            {
                status = commReq.ExecuteRequest(this, ref queryResponse);
                if (PCCSErrors.CONA_OK != status)
                {
                    throw new catalogs.ExecuteRequestFailedException("Outer request failed with error: " + status.ToString());
                }

                int outerOperationId = commReq.OperationId;
                if (-1 != outerOperationId)
                {
                    int pollRound = 1;
                    while (true)
                    {
                        if (PhoneComm.IsShuttingDown)
                        {
                            break;
                        }

                        catalogs.TaskStatus taskStatus = new catalogs.TaskStatus(outerOperationId, false);
                        pollingTimedOut = true;
                        if (PCCSErrors.CONA_OK != (status = taskStatus.ExecuteRequest(this, ref queryResponse)))
                        {
                            throw new catalogs.ExecuteRequestFailedException("Status request failed with error: " + status.ToString());
                        }
                        commReq.DelayedResponse = queryResponse;

                        if (!commReq.DelayedResponse.Contains("<Code>executing</Code>"))
                        {
                            break;
                        }

                        System.Threading.Thread.Sleep(pollDelayMilliseconds * (pollRound <= 10 ? pollRound : 10));
                        if (pollRound > 30)
                        {
                            TRACE.LINE("Poll limit reached, terminating request polling.");
                            throw new catalogs.ExecutePollingTimeoutException("Poll limit reached, terminating request polling.");
                        }
                        pollRound++;
                    }
                }
				TRACE.LINE("ExecuteRequest evaluates response to:\n" + commReq.DelayedResponse);
			}
			catch (catalogs.ExecuteRequestFailedException rfe)
			{
				if (commReq is catalogs.SendSMS && !pollingTimedOut && PCCSErrors.ECONA_CONNECTION_LOST == status) 
				{ 
					status = PCCSErrors.ECONA_UNKNOWN_ERROR;
				}
				TRACE.LINE(rfe.Message);
			}
            catch (catalogs.ExecutePollingTimeoutException rpe)
            {
                status = PCCSErrors.ECONA_FAILED_TIMEOUT;
                TRACE.LINE(rpe.Message);
            }

            TRACE.END(this);
            return ((uint)status); // Contains now possible CONAPI-level error
        }

		/// <summary>
		/// Runs Catalogs api request
		/// </summary>
		/// <param name="apiRequest">Catalogs api request</param>
		/// <param name="strXmlOutput">out argument containing XML output</param>
		/// <returns>api return code</returns>
		private uint RunCatalogsRequest(catalogs.BaseCatalogComm query, ref string strXmlOutput) 
		{
			TRACE.START(this);

			uint enStatus = 0;

			if(!IsConnected) 
				return (uint)PCCSErrors.ECONA_DEVICE_NOT_FOUND;

			
			strXmlOutput = null;

            enStatus = ExecuteRequest(query, -1);

			strXmlOutput = query.DelayedResponse;

            if (null != strXmlOutput)
            {
                if (strXmlOutput.Equals("error"))
                {
                    enStatus = (uint)PCCSErrors.ECONA_UNKNOWN_ERROR;
                }
                if (strXmlOutput.Equals("cancel"))
                {
                    enStatus = (uint)PCCSErrors.ECONA_CANCELLED;
                }
            }

			if ((uint)PCCSErrors.ECONA_UNKNOWN_ERROR_DEVICE == enStatus && EDeviceValidity.Catalogs == DeviceValidity)
			{
				throw new catalogs.MobileClientNotRespondingException("Mobile client not responding to request: "+query.ToString());
			}

			TRACE.END(this);
			return enStatus;
		}

		/// <summary>
		/// Fetch client info
		/// </summary>
		void GetClientInfo()
		{
            TRACE.START(this);
            catalogs.ClientInfo cliInfo = new catalogs.ClientInfo();
			RunCatalogsRequest(cliInfo, ref m_clientInfo);
            m_familyUid = cliInfo.m_familyUid;
            TRACE.END(this);
		}

		/// <summary>
		/// Fetch device info
		/// </summary>
		void GetDeviceInfo()
		{
            TRACE.START(this);
            catalogs.DeviceInfo queryDeviceInfo = new catalogs.DeviceInfo();
            RunCatalogsRequest(queryDeviceInfo, ref m_deviceInfo);
            TRACE.END(this);
		}

		/// <summary>
		/// Fetch device version info
		/// </summary>
		void GetVersionInfo()
		{
            TRACE.START(this);
            catalogs.VersionInfo queryVersionInfo = new catalogs.VersionInfo();
            RunCatalogsRequest(queryVersionInfo, ref m_versionInfo);
            TRACE.END(this);
		}

		/// <summary>
		/// Fetch device network info
		/// </summary>
		private void GetNetworkInfo()
		{
            TRACE.START(this);
            catalogs.NetworkInfo queryNetworkInfo = new catalogs.NetworkInfo();
            RunCatalogsRequest(queryNetworkInfo, ref m_networkInfo);
            TRACE.END(this);
		}

		/// <summary>
		/// Fetch memory info of device
		/// </summary>
		private List<MemoryStatus> GetMemoryInfos()
		{
            TRACE.START(this);
            catalogs.MemoryInfo queryMemInfo = new catalogs.MemoryInfo();
            string strXmlQueryRet = null;
            RunCatalogsRequest(queryMemInfo, ref strXmlQueryRet);
            List<MemoryStatus> ret = queryMemInfo.MemoryStatus;
            TRACE.END(this);

			return ret;
		}

		/// <summary>
		/// Get device client info
		/// </summary>
		public string ClientInfo
		{
			get
			{
				// Try to refresh if needed
				if(null == m_clientInfo)
				{
					if(IsConnected)
					{
						GetClientInfo();
					}
					else
						throw new OperationInvalidInOfflineException();
				}
				
				// Create an empty fall back
				StringBuilder sbNoInfo = new StringBuilder();
				sbNoInfo.AppendFormat("<client>"+
                    "<software type = \"\" version = \"\"></software>"+
                    "<hardware><identification></identification>"+
                    "<firmwareVersion>{0}</firmwareVersion></hardware></client>", Model);
				string emptyInfo = sbNoInfo.ToString();
				
				// return value
				if(null != m_clientInfo)
					return m_clientInfo;
				return emptyInfo;
			}	
		}

		/// <summary>
		/// Get device's family UID.
		/// </summary>
		public string FamilyUid
		{
			get
			{
				// Try to refresh if needed
				if(null == m_familyUid)
				{
					if(IsConnected)
					{
						GetClientInfo();
					}
					else
						throw new OperationInvalidInOfflineException();
				}

				// return value
				if(null != m_familyUid)
					return m_familyUid;
				return "Not available";
			}	
		}

		/// <summary>
		/// Get device model name
		/// </summary>
		public string DeviceModel
		{
			get
			{
				if(null == m_deviceModel)
				{
					if(null == m_clientInfo)
					{
						if(IsConnected)
						{
							GetClientInfo();
						}
						else
							throw new OperationInvalidInOfflineException();
					}
					ClientInfoParser parser = new ClientInfoParser(this);
                    parser.ParseInfo(m_clientInfo);
				}
				if(null != m_deviceModel)
					return m_deviceModel;
				return "N/A";
			}
		}

		/// <summary>
		/// Get device SSID
		/// </summary>
		public string SSID
		{
			get
			{
				if(null == m_SSID)
				{
					if(null == m_clientInfo)
					{
						if(IsConnected)
						{
							GetClientInfo();
						}
						else
							throw new OperationInvalidInOfflineException();
					}
                    ClientInfoParser parser = new ClientInfoParser(this);
                    parser.ParseInfo(m_clientInfo);
				}
				if(null != m_SSID && !m_SSID.Equals(string.Empty))
					return m_SSID;
				return "N/A";
			}
		}

		/// <summary>
		/// Get mobile client version
		/// </summary>
		public string MobileClientVersion
		{
			get
			{
				if(null == m_MobileClientVersion)
				{
					if(null == m_clientInfo)
					{
						if(IsConnected)
						{
							GetClientInfo();
						}
						else
							throw new OperationInvalidInOfflineException();
					}
					ClientInfoParser parser = new ClientInfoParser(this);
                    parser.ParseInfo(m_clientInfo);
				}
				if(null != m_MobileClientVersion && !m_MobileClientVersion.Equals(string.Empty))
					return m_MobileClientVersion;
				return "0.0.0"; // Something that again fails version checks
			}
		}

		
		/// <summary>
		/// Get device device info
		/// </summary>
		public string DeviceInfo
		{
			get
			{			
				// Try to refresh if needed
				if(null == m_deviceInfo)
				{
					if(IsConnected)
					{
						GetDeviceInfo();
					}
					else
						throw new OperationInvalidInOfflineException();
				}
				// return value
				if(null != m_deviceInfo)
					return m_deviceInfo;
				return "N/A";
			}
		}

		/// <summary>
		/// Get device version info
		/// </summary>
		public string VersionInfo
		{
			get
			{			
				// Try to refresh if needed
				if(null == m_versionInfo || m_versionInfo.Equals("0.0") || m_versionInfo.Equals(string.Empty))
				{
					if(IsConnected)
					{
						GetVersionInfo();
					}
					else
                        if (null == m_versionInfo || m_versionInfo.Equals(string.Empty))
                            throw new OperationInvalidInOfflineException();
				}
				// return value
				if(null != m_versionInfo)
					return m_versionInfo;
				return "N/A";
			}
		}

		/// <summary>
		/// Get device storage memory info
		/// </summary>
		public List<MemoryStatus> MemoryInfo
		{
			get
			{
				TRACE.START(this);

				if(!IsConnected) 
					throw new OperationInvalidInOfflineException();
				
				// Refresh cached values
				m_memoryStatuses = GetMemoryInfos();

				TRACE.END(this);
				return m_memoryStatuses;
			}
		}

		/// <summary>
		/// Get external memory info
		/// </summary>
		public MemoryStatus ExternalMemoryStatus
		{
            get
			{
				TRACE.START(this);
				MemoryStatus ret = null;
			
				if(null != m_memoryStatuses)
				{
					foreach(MemoryStatus status in m_memoryStatuses)
					{
						if(status.MediaType.Equals("memcard"))
						{
							ret = status;
							break;
						}
					}
				}
				TRACE.END(this);
				return ret;
			}
		}

		/// <summary>
		/// Get device network info
		/// </summary>
		public string NetworkInfo
		{
			get
			{
				// Try to refresh if needed
				if(null == m_networkInfo)
				{
					if(IsConnected)
					{
						GetNetworkInfo();
					}
					else
						throw new OperationInvalidInOfflineException();
				}
				// Create an empty fall back
				string emptyInfo = "<network></network>";
				// return value
				if(null != m_networkInfo)
					return m_networkInfo;
				return emptyInfo;
			}
		}

		/// <summary>
		/// Send SMS
		/// </summary>
		/// <returns>Status code of the last sent segment</returns>
		public uint SendSMS(string strPhoneNumber, string strMessage)
		{
			TRACE.START(this);

			uint enStatus = 0;

			if(!IsConnected) 
				throw new OperationInvalidInOfflineException();

			int smsMaxLength = 160; 
			
			// Split the message into segments of at most smsMaxLength characters
			int segmentCount = strMessage.Length/smsMaxLength + ((0 == strMessage.Length % smsMaxLength) ? 0 : 1) ;
		
			for (int curSegmentNo = 0; curSegmentNo < segmentCount; curSegmentNo++)
			{
				string strXmlQueryRet = null;

				int currentMessageLength = (strMessage.Length - (curSegmentNo * smsMaxLength)) > smsMaxLength? smsMaxLength : (strMessage.Length - (curSegmentNo * smsMaxLength));
				string strCurrentMessage = strMessage.Substring(curSegmentNo*smsMaxLength, currentMessageLength);
				enStatus = RunCatalogsRequest(new catalogs.SendSMS(strPhoneNumber, strCurrentMessage), ref strXmlQueryRet);
				if((uint)PCCSErrors.ECONA_CONNECTION_LOST == enStatus)
				{
					enStatus = 0;
				}
				if(0 != enStatus) 
				{
					break;
				} 
			}

			TRACE.END(this);
			return enStatus;
		}

		/// <summary>
		/// Launch an application
		/// </summary>
		/// <param name="strApplicationUid">Uid of launched application</param>
		public void LaunchApplication(string strApplicationUid)
		{
			TRACE.START(this);

			if(!IsConnected) 
				throw new OperationInvalidInOfflineException();

			string strQueryRet = null;
			RunCatalogsRequest(new catalogs.LaunchApplication(strApplicationUid), ref strQueryRet);

			TRACE.END(this);
		}

		/// <summary>
		/// Uninstalls given applications
		/// </summary>
		/// <param name="Applications">Applications to be uninstalled</param>
		/// <returns>List of ApplicationInfo structs with status of uninstallation</returns>
		public List<ApplicationInfo> UninstallApplication(List<ApplicationInfo> Applications)
		{
			TRACE.START(this);
			if(!IsConnected) 
				throw new OperationInvalidInOfflineException();

			List<ApplicationInfo> ret = new List<ApplicationInfo>();

			for(int index = 0; index < Applications.Count; index++)
			{
				string strQueryRet = null;
				ApplicationInfo appInfo = Applications[index];
				uint enStatus = RunCatalogsRequest(new catalogs.UninstallApplication(appInfo.Uid), ref strQueryRet);
				if(0 != enStatus || strQueryRet.Equals("cancel")) 
				{
					appInfo.Uninstalled = false;
				} 
				else
				{
					appInfo.Uninstalled = true;
				}
				ret.Add(appInfo);
			}
			TRACE.END(this);
			return ret;
		}
		
		/// <summary>
		/// Lists a set of file(s) and directory(s) under a given device folder path.
		/// </summary>
		/// <param name="strRootFolder">Full path to the root folder.</param>
		/// <returns>List of IDeviceFileInfo:s containing file(s) and folder information.</returns>
		public List<IDeviceFileInfo> FileList(string strRootFolder)
		{
			TRACE.START(this);

			if(!IsConnected) 
				throw new OperationInvalidInOfflineException();

			FileListing listing = new FileListing(this, strRootFolder);
			List<IDeviceFileInfo> ret = listing.GetListing();
			TRACE.END(this);
			return ret;
		}

		/// <summary>
		/// Lists a set of file(s) and directory(s) under given device folder paths and combins the results.
		/// End result file and folder name set does not necessarily loose any entries even if folders would 
		/// contain different kind of information without overwriting information in the first folder. In 
		/// other words result shows files existing in each folder and not the best possible info requested from
		/// the device. Mainly used in shutdown backup/restore process.
		/// </summary>
		/// <param name="folders">String array containing full paths to the folders. Array
		/// is expected to contain unique values!</param>
		/// <returns>Listing of IDeviceFileInfo:s containing file(s) and folder information.</returns>
		public List<IDeviceFileInfo>[] FileList(string[] folders)
		{
			TRACE.START(this);

			if(!IsConnected) 
				throw new OperationInvalidInOfflineException();

			List<IDeviceFileInfo>[] ret = new List<IDeviceFileInfo>[folders.Length];
			// Loop through given folders and collect file(s) and directories
			int index = 0;
			foreach(string strRootFolder in folders)
			{	
				try 
				{
					ret[index++] = FileList(strRootFolder);
				} 
                catch (DirectoryNotFoundException)
                {}
				catch(Exception e)
				{
					TRACE.LINE(e.ToString());
				}
			}
			TRACE.END(this);
			return ret;
		}

		/// <summary>
		/// Request a list of special paths in the device. Paths are returned in a Dictionary object
		/// and each path has a constant string value of its own providing the key to the Dictionary.
		/// </summary>
		/// <returns>Device's special paths combined as Dictionary object.</returns>
		public Dictionary<string,string> DevicePaths()
		{
			TRACE.START(this);

			if(!IsConnected) 
				throw new OperationInvalidInOfflineException();

			if(!IsCatalogsCompatible) 
				throw new DeviceNotCatalogsCompatibleException();

			Dictionary<string,string> ret = null;
			string strResultXML = string.Empty;
			catalogs.DevicePaths dp = new Aldavo.PhoneComm.Device.catalogs.DevicePaths();
			RunCatalogsRequest(dp, ref strResultXML);
			ret = dp.DevicePathTable;
			TRACE.END(this);
			return ret;
		}

        private PCCSErrors ExecuteTransfer(BaseFileTransferInfo fti)
        {
            TRACE.START(this);

            PCCSErrors ret = PCCSErrors.CONA_OK;
            uint dwCompatibility = 0;

			if( EFileTransferDirection.FromPC == fti.Direction ) {
                // Prioritize more on compatibility mode, unless someone said we don't need it
                dwCompatibility = /* CONA_COMPATIBILITY_DIR_TO_PC*/ (1 << 2);

				if (!(fti.TargetLocation.EndsWith(@"\"))) 
				{
					fti.TargetLocation += @"\";
				}

				// Check if we need to create subfolder
				if ("" != fti.Subfolder) 
				{
					// Silently create the subfolder
					string strTarget = fti.TargetLocation + fti.Subfolder;

					ret = (PCCSErrors)s_filesys.CreateFolder(this.m_hFileSys, fti.Subfolder, fti.TargetLocation);
					if (ret != PCCSErrors.CONA_OK)
					{
                        TRACE.LINE("Failed to create folder " + strTarget);
						return ret;
					}
					fti.TargetLocation = strTarget + @"\";
				}
			} else if (EFileTransferDirection.ToPC == fti.Direction) {
                // Prioritize more on compatibility mode, unless someone said we don't need it
                dwCompatibility = /* CONA_COMPATIBILITY_PC_TO_DIR*/ (1 << 1);
            }

			// Set listeners
			CONAFileOperationsCallback += new FileOperationListener(fti.OnFileTransferNotify);
			if(fti.Move) 
			{
				switch(fti.Options)
				{
					case EFileTransferOption.TryOverwrite :
						dwCompatibility |= (uint)CONA_RESERVED_VALUES.CONA_OVERWRITE;
						break;
					default :
						break;
				}
                ret = (PCCSErrors)s_filesys.MoveFile(this.m_hFileSys, dwCompatibility, fti.Filename, fti.SourceFile, fti.TargetLocation);
            } else {
				switch(fti.Options) 
				{
					case EFileTransferOption.TryOverwrite:					
                        dwCompatibility |= (uint)CONA_RESERVED_VALUES.CONA_OVERWRITE ;
						break;
					default:
                        dwCompatibility |= /* CONA_COMPATIBILITY_FILESIZE_CHECK */(1 << 5) ;
						break;
				}
                ret = (PCCSErrors)s_filesys.CopyFile(this.m_hFileSys, dwCompatibility, fti.Filename, fti.SourceFile, fti.TargetLocation);
			}
			CONAFileOperationsCallback -= new FileOperationListener(fti.OnFileTransferNotify);

			if( PCCSErrors.CONA_OK != ret ) 
			{
				AldavoError transferError = AldavoError.ERR_ENDPOINT_RECEIVE_FILE;

				switch( ret )
				{
					case PCCSErrors.ECONA_CONNECTION_LOST:
						transferError = AldavoError.ERR_TRANSFER_PC_TO_DIR_ERR;
						break;
					case PCCSErrors.ECONA_MEMORY_FULL:
                        transferError = AldavoError.ERR_ENDPOINT_MEMORY_FULL;
						break;
					case PCCSErrors.ECONA_CURRENT_FOLDER_NOT_FOUND:
						transferError = AldavoError.ERR_TARGET_NOT_FOUND;
						break;
					default:
						break;
				}

				if( EFileTransferDirection.FromPC == fti.Direction ) 
				{
					fti.FireTransferCompleted((uint)transferError, fti.Filename);
				} 
				else 
				{
					fti.FireTransferCompleted((uint)transferError, Path.GetFileName(fti.SourceFile));
				}
			}
            TRACE.END(this);
            return ret;
        }

		/// <summary>
		/// Executes install application on given file.
		/// </summary>
		/// <param name="fti">File transfer info containing media type, source file name and install action info.</param>
		/// <returns>Success or failure.</returns>
        private PCCSErrors ExecuteInstallAction(BaseFileTransferInfo fti, bool deliveryInstall)
        {
            TRACE.START(this);
			
			PCCSErrors ret = PCCSErrors.CONA_OK;

			if(fti.DirectMobileClientUpdate)
			{
				// Mobile client is installed separately
    			return ret;
			}
			string queryOperationReply = string.Empty;
			string mimeType = deliveryInstall ? "application/vnd.oma.drm.message" : @fti.MIMEType;

			FileInfo fi = new FileInfo(fti.SourceFile);
			string fileName = fti.TargetLocation + fi.Name;

			catalogs.StartTransfer st = new Aldavo.PhoneComm.Device.catalogs.StartTransfer(
				fileName, "install", "toDevice", mimeType,
				"application", (uint)fi.Length);
			ret = (PCCSErrors)RunCatalogsRequest(st, ref queryOperationReply);
			if (-1 != st.OperationId)
			{
				// Application install data, so finalize transfer
				catalogs.EndTransfer ei = new catalogs.EndTransfer(st.OperationId);

				ret = (PCCSErrors)RunCatalogsRequest(ei, ref queryOperationReply);
				fti.TransferResponse = queryOperationReply;
				fti.ApplicationUid = ei.ApplicationUid;
				fti.ThemeName = ei.ThemeName;
				fti.TargetFilename = ei.Filename;
			}
		 
  			TRACE.END(this);
  			return ret;
  		}
		
		/// <summary>
		/// Install Mobile Client. 
		/// Uses sis installation, since agreement based installer for nin, 
		/// npd and nif hangs if mobile client is already installed!
		/// </summary>
		/// <param name="fti">File transfer info containing media type and sis file name.</param>
		/// <returns>Success or failure.</returns>
        private PCCSErrors InstallMobileClient(BaseFileTransferInfo bfti)
        {
            TRACE.START(this);
	        PCCSErrors ret = PCCSErrors.CONA_OK;
            if( !IsConnected )
            {
                throw new OperationInvalidInOfflineException(); 
            }
            
            // Set install command parmeters in input structure
            CONAPI_APPLICATION_SIS applicationInstallInfo = new CONAPI_APPLICATION_SIS();
            applicationInstallInfo.pstrFileNameSis = @bfti.SourceFile;
            IntPtr pApplicationInstallInfo = IntPtr.Zero;
            
            // Add listeners
			CONAFileOperationsCallback += new FileOperationListener(bfti.OnFileTransferNotify);
			pApplicationInstallInfo = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(CONAPI_APPLICATION_SIS)));
            Marshal.StructureToPtr(applicationInstallInfo, pApplicationInstallInfo, false);

            // Set install options
            uint dwCompatibility = 0; 
			dwCompatibility |= (1 << 4); //CONA_OPTION_NO_UI (1 << 4)
			dwCompatibility |= (1 << 18); //CONA_RESERVED_VALUES (1 << 18) for mandatory capability installation.

            // Defines installation media
            uint dwDestinationFlag = 1; // CONA3_MEDIA_PHONE, destination PCCS media, defines enum fs_fileaccess_media_binaries

            // Request installation
			ret = (PCCSErrors)s_filesys.InstallApplication(this.m_hFileSys, dwDestinationFlag, pApplicationInstallInfo, dwCompatibility, null, null);

            // Cleanup
            if( IntPtr.Zero != pApplicationInstallInfo )
            {
                Marshal.DestroyStructure(pApplicationInstallInfo, typeof(CONAPI_APPLICATION_SIS));
                Marshal.FreeHGlobal(pApplicationInstallInfo);
            }
                
			CONAFileOperationsCallback -= new FileOperationListener(bfti.OnFileTransferNotify);

			TRACE.END(this);
	        return ret;
        }

		/// <summary>
		/// Transfers files to device. 
		/// <para>NOTE: BaseFileTransferInfo objects in transferInfoList will get some parameters
		/// modified permanently during this call, including invoking the every transfer completion 
		/// event handler for every file in the list.</para>
		/// </summary>
		/// <param name="transferInfoList">List of file transfer objects containing file specifications for each file to transfer.</param>
		/// <returns>Success or failure.</returns>
        public PCCSErrors TransferFiles(List<BaseFileTransferInfo> transferInfoList)
        {
            TRACE.START(this);

			PCCSErrors ret = PCCSErrors.CONA_OK;
			if( null == transferInfoList ) 
			{
				throw new NullReferenceException();
			}
			if (!IsConnected)
			{
				throw new OperationInvalidInOfflineException();
			}

            BaseFileTransferInfo fti = null;
            for (int index = 0; index < transferInfoList.Count; index++)
            {
                try
                {
                    fti = transferInfoList[index];
                    if (fti.DirectMobileClientUpdate)
                        ret = InstallMobileClient(fti);
                    else
                        ret = ExecuteTransfer(fti);
                }
                catch (Exception e)
                {
                    TRACE.LINE("ExecuteTransfer failure! " + e.ToString());
                    ret = PCCSErrors.ECONA_UNKNOWN_ERROR;
                }
                finally
                {
                    if (PCCSErrors.CONA_OK != ret)
                    {
						index++;
						for(; index < transferInfoList.Count; index++) 
						{
							transferInfoList[index].FireTransferCompleted((uint)AldavoError.ERR_TRANSFER_OPERATION_CANCELED, string.Empty);
						}
                        throw new PCCSErrorException(ret);
                    }
                }
            }

			for(int index = 0; index < transferInfoList.Count; index++)
            {
                fti = transferInfoList[index];
                try
                {
                    ret = ExecuteAction(fti);
                }
                catch (catalogs.MobileClientNotRespondingException mne)
                {
                    // Clean up transferred files
                    for (int i = 0; i < transferInfoList.Count; i++)
                    {
                        BaseFileTransferInfo bfti = transferInfoList[i];
                        string strTargetFile = string.Empty;
                        if (!String.IsNullOrEmpty(bfti.TargetFilename))
                        {
                            strTargetFile = bfti.TargetFilename;
                        }
                        else
                        {
                            strTargetFile = bfti.TargetLocation + bfti.SourceFile.Substring(bfti.SourceFile.LastIndexOf("\\") + 1);
                        }
                        strTargetFile = strTargetFile.TrimStart(new char[] { '\\' });

                        DeleteFile(strTargetFile);
                    }

                    throw mne;
                }

                if (fti.Dependency)
                {
                    if (PCCSErrors.CONA_OK != ret)
                        break;
                    if (fti.TransferResponse != null && fti.TransferResponse.Equals("error"))
                    {
                        ret = PCCSErrors.ECONA_UNKNOWN_ERROR_DEVICE;
                        break;
                    }
                }
            }
            TRACE.END(this);
            return ret;
	    }

		/// <summary>
		/// Executes file action that was specified in file transfer object paramters
		/// </summary>
		/// <param name="fti">BaseFileTransferInfo containing file action specification.</param>
		/// <returns>Success or failure.</returns>
        private PCCSErrors ExecuteAction(BaseFileTransferInfo fti)
        {
            PCCSErrors ret = PCCSErrors.CONA_OK ;
            EFileTransferAction action = fti.Action;
			if( EFileTransferDirection.ToPC == fti.Direction ) 
			{
				action = EFileTransferAction.DoNothing;				
			}

            bool deliveryInstall = false;

            try
            {
                deliveryInstall = ExecuteDeliveryAction(fti);
            }
            catch (PCCSErrorException error)
            {
                ret = error.PCCSError;
                return ret;
            }

			string filename;

			if (string.IsNullOrEmpty(fti.TargetFilename))
            {
				filename = fti.SourceFile;
				filename = filename.Substring(filename.LastIndexOf("\\")+1);
				fti.TargetFilename = fti.TargetLocation + filename;
            }
            
            try 
            {
				// Additionally do needed type action specific to file
				switch (action)
				{
					case EFileTransferAction.InstallApplication :
						if(!deliveryInstall )
						{
							ret = ExecuteInstallAction(fti, false);
						}
						break;
					
					case EFileTransferAction.SetWallpaper :
						ret = (PCCSErrors)ExecuteSetAsAction("wallpaper", fti.TargetFilename);
						break;
					
					case EFileTransferAction.SetRingtone :
						ret = (PCCSErrors)ExecuteSetAsAction("ringtone", fti.TargetFilename);
						break;
					
					case EFileTransferAction.DoNothing:
						break;
				} 
			} catch (Exception err) {
				TRACE.LINE("Install action failed! " + err.ToString());
				if(err is catalogs.MobileClientNotRespondingException)
					throw err;
				ret = PCCSErrors.ECONA_NOT_SUPPORTED_DEVICE;
			}

            return ret;
        }

		/// <summary>
		/// Executes delivery install action that was specified in BaseFileTransferInfo parmeters
		/// </summary>
		/// <param name="fti">BaseFileTransferInfo containing BaseFileTransferInfo specification.</param>
		/// <returns>Success or failure.</returns>
        private bool ExecuteDeliveryAction(BaseFileTransferInfo bfti)
        {
            bool ret = false;

            string deliveryMimeType = string.Empty;
            if(!string.IsNullOrEmpty(bfti.DeliveryMIME) ) 
            {
                 deliveryMimeType = bfti.DeliveryMIME;
            } 
            else 
            {
                deliveryMimeType = bfti.MIMEType;
            }

            if( string.IsNullOrEmpty(deliveryMimeType )) 
            {
                return ret;
            }
            
			if( deliveryMimeType.Equals("application/vnd.oma.drm.message")
				&& (PCCSErrors.CONA_OK == ExecuteInstallAction(bfti, true)) ) 
			{
				ret = true;
			}

			if( null != bfti.RightsObjects && bfti.RightsObjects.Count > 0 )
			{
				foreach(RightsObject ro in bfti.RightsObjects)
				{
					if(string.IsNullOrEmpty(ro.Uri) || string.IsNullOrEmpty(ro.Mime))
					{
                        throw new PCCSErrorException(PCCSErrors.ECONA_UNKNOWN_ERROR);
					}
                    PCCSErrors roStatus = (PCCSErrors)DownloadDRM(ro.Uri, ro.Mime);

					if( PCCSErrors.CONA_OK != roStatus ) 
					{
						throw new PCCSErrorException(roStatus);
					} 					
				}
			}

            return ret;
        }

		/// <summary>
		/// Deletes a list of filenames from devices file system.
		/// </summary>
		/// <param name="fileList">List of filenames to be deleted.</param>
		/// <returns>List of DeleteFileInfo structs with status of deletion.</returns>
		public List<DeleteFileInfo> DeleteFiles(List<DeleteFileInfo> fileList)
		{
			TRACE.START(this);
			List<DeleteFileInfo> ret = new List<DeleteFileInfo>();

			for(int index = 0; index < fileList.Count; index++)
			{
				DeleteFileInfo deleteFileInfo = fileList[index];
				TRACE.LINE("Filepath:"+deleteFileInfo.FileName);
				PCCSErrors status = DeleteFile(deleteFileInfo.FileName);
				TRACE.LINE("Return code:"+status.ToString());
				if(PCCSErrors.CONA_OK != status) 
				{
					deleteFileInfo.Deleted = false;
				} 
				else
				{
					deleteFileInfo.Deleted = true;
				}
				ret.Add(deleteFileInfo);
			}
			TRACE.END(this);
			return ret;
		}
		
		/// <summary>
		/// Deletes a given file from devices file system.
		/// </summary>
		/// <param name="fileList">Filename to be deleted.</param>
		/// <returns>Success or failure of id CONAPI_SUCCESS.</returns>
        private PCCSErrors DeleteFile(string strFileName)
        {
			TRACE.START(this);
			PCCSErrors enStatus = (PCCSErrors)s_filesys.DeleteFile(m_hFileSys, strFileName, null);

			TRACE.END(this);
			return enStatus;
        }

		/// <summary>
		/// List installed applications
		/// </summary>
		/// <returns>List of installed applications</returns>
		public List<ApplicationInfo> ListApplications()
		{
            TRACE.START(this);
			if(!IsConnected) 
				throw new OperationInvalidInOfflineException();

			List<ApplicationInfo> ret = null;
			catalogs.ApplicationList appList = new Aldavo.PhoneComm.Device.catalogs.ApplicationList();
			string strXmlQueryRet = string.Empty;
			RunCatalogsRequest(appList, ref strXmlQueryRet);
			ret = appList.InstalledApplications;
            TRACE.END(this);
			return ret;
		}

		/// <summary>
		/// Test for equal status.
		/// </summary>
		/// <param name="obj">The other device state object.</param>
		/// <returns>Are the two equal or not.</returns>
		public override bool Equals(object obj)
		{
			if(null == obj) 
			{
				return false;
			}
			if(null == SerialNumber) 
			{
				return false;
			}
			if(obj.GetType() != this.GetType()) 
			{
				return base.Equals(obj); 
			}
			return SerialNumber.Equals(((Device)obj).SerialNumber); 
		}
		
		/// <summary>
		/// Calculate hashcode.
		/// </summary>
		/// <returns>Hashvalue of object.</returns>
		public override int GetHashCode()
		{
			// Equal devices share a serial number, and so its hash
			return (null == SerialNumber) ? base.GetHashCode() : SerialNumber.GetHashCode();
		}

		public abstract class InfoParser
		{
			protected Device m_device;
		
			public InfoParser(Device device)
			{
				m_device = device;
			}
			
			/// <summary>
			/// Parses xml string 
			/// </summary>
			/// <param name="info">output of queryClientInfo/queryDeviceInfo/queryNetworkInfo</param>
			/// <returns>true if parsing was successful</returns>
			public bool ParseInfo(string info)
			{
				// Do not parse empty string
				if(string.IsNullOrEmpty(info))
					return false;


				bool success = true;

				// Use Xml tools to find interested tags and their parents
				try
				{
					XmlDocument doc = new XmlDocument();
				
					doc.LoadXml(info);
					XPathNavigator navigator = doc.DocumentElement.CreateNavigator();

					XPathNodeIterator iterator = navigator.Select(GetBaseNode());
					XPathNavigator node = iterator.Current; //assigining first matching node
					if (RequiredChildCount() > 0)
					{
						iterator = node.SelectChildren(XPathNodeType.All); // renew the setting on iterator for nested (child) nodes

						if(RequiredChildCount() != iterator.Count) {
							return false; // Check count
						}

						while(iterator.MoveNext())
						{
							if(!ParseNode(iterator.Current))
							{
								success = false;
								break;
							}
						}
					} 
					else 
					{
						if(!ParseNode(node))
						{
							success = false;
						}
					}
				}
				catch(Exception ex)
				{
                    TRACE.LINE("\n\n* * * Error in parsing document content. * *");
					TRACE.LINE(ex.ToString());
					success = false;
				}
				AssignValues();
				return success;
			}
			
			protected virtual void AssignValues()
			{
			}
			
			protected abstract string GetBaseNode();
			
			/// <summary>
			/// Xml child element count needed/wanted
			/// </summary>
			/// <returns>returns 0 if only base node is required</returns>
			protected abstract int RequiredChildCount();
			
			/// <summary>
			/// Parses single node.
			/// </summary>
			/// <param name="iterator">Current node iterator handle</param>
			/// <returns>false if node does not contain critical information node wanted.</returns>
			/// <remarks>IMPORTANT, some properties might not exist in devices and this does not 
			/// mean a failure of the parsing. For example, ECONA_TEXT network info supplied from devices 
			/// might have one only an empty tag:s which in which case parsing needs to return false.</remarks>
			protected abstract bool ParseNode(XPathNavigator node);
		}

		// NetworkInfo parser
		public class NetworkInfoParser : InfoParser
		{
			public NetworkInfoParser(Device device) : base(device)
			{
			}

			protected override string GetBaseNode()
			{
				return "network";
			}
			
			protected override int RequiredChildCount()
			{
				return 0;
			}

			protected override bool ParseNode(XPathNavigator node)
			{
				if(node == null)
					return false;
				
				string strMcc = node.GetAttribute("mcc", node.NamespaceURI);
				string strMnc = node.GetAttribute("mnc", node.NamespaceURI);
				string strCurrentMcc = node.GetAttribute("currentMcc", node.NamespaceURI);
				string strCurrentMnc = node.GetAttribute("currentMnc", node.NamespaceURI);
				
				if( string.IsNullOrEmpty(strMcc) || string.IsNullOrEmpty(strMnc) 
						|| string.IsNullOrEmpty(strCurrentMcc) || string.IsNullOrEmpty(strCurrentMnc))
					return false;
				
				return true;
			}
		}

		// ClientInfo parser
		public class ClientInfoParser : InfoParser
		{
			public ClientInfoParser(Device device) : base(device)
			{
			}
			
			public string m_SSID = string.Empty;
			public string m_MobileClientVersion = string.Empty;
			public string m_DeviceModel = string.Empty;

			protected override string GetBaseNode()
			{
				return "client";
			}

			// Have required both software and hardware/firmwareVersion
			protected override int RequiredChildCount()
			{
				return 2;
			}

			protected override bool ParseNode(XPathNavigator node)
			{
				if(node == null)
					return false;

				bool success = true;
				switch(node.Name)
				{
					case "software":
					{
						string sType = node.GetAttribute("type", node.NamespaceURI);
						m_SSID = node.GetAttribute("ssid", node.NamespaceURI);
						m_MobileClientVersion = node.GetAttribute("version", node.NamespaceURI);
						if( string.IsNullOrEmpty(sType) || string.IsNullOrEmpty(m_MobileClientVersion))
						{
							success = false;
						}

						break;
					}
					
					case "hardware":
					{	
						XPathNodeIterator fieldsIterator = node.SelectChildren(XPathNodeType.All);

						XPathNavigator field = null;

						while(fieldsIterator.MoveNext())
						{
							field = fieldsIterator.Current;
							switch(field.Name)
							{
								case "identification":
									m_DeviceModel = field.Value;
									break;
							}
						}

						if(string.IsNullOrEmpty(m_DeviceModel)) 
						{ 
							success = false;
						}
						break;
					}
				}
				return success;
			}

			protected override void AssignValues()
			{
				m_device.m_SSID = m_SSID;
				m_device.m_MobileClientVersion = m_MobileClientVersion;
				m_device.m_deviceModel = m_DeviceModel;
			}
		}
	}
}
