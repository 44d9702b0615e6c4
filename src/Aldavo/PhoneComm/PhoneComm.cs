/*
 * Wraps a native device-management and file-system interface as an engine module. It tracks a list
 * of phones, one of them active, and turns native callbacks into engine commands and listener
 * notifications. Native status and protocol callbacks arrive at static methods, which fan out
 * through static multicast delegates to the handlers each constructed instance subscribed; each
 * instance then enqueues CommandItems on the engine or on its own CommandQueue, which Run drains.
 * GetDevices builds the device list lazily from currently connected devices plus those stored in
 * an XML file with an encrypted copy, and the list is saved and dropped when the native side
 * reports start or error, so the next query rebuilds it. InitializeModule has to run before any
 * path that touches the engine, settings or queue, and the native handle is shared and
 * reference-counted across instances.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Threading;
using System.Xml;
using System.Text;
using System.IO;
using Common;
using Common.Generic;
using Aldavo.Common;
using Aldavo.Common.Queueing;
using Aldavo.Common.DataTypes;
using Aldavo.PhoneComm.Device;
using Connapi30;
using devtools;

namespace Aldavo.PhoneComm
{
    /// <summary>
    /// Container for Commonapi interface.
    /// Implements IEngineModule interface.
    /// </summary>
    public class PhoneComm : AbstractRunnable, IEngineModule
    {
        #region DELEGATES

        /// <summary>
        /// Signature of the static fan-out for native device callbacks; each instance adds
        /// PhoneComm_DeviceCONACallbackEvents to it in its constructor.
        /// </summary>
        private delegate void DeviceCONACallbackListener(uint dwStatus, string pstrSN);
        /// <summary>
        /// Static fan-out for protocol monitor messages, after OnProtocolMonitorCallback has turned
        /// the raw bytes into indented XML text.
        /// </summary>
        private delegate void DeviceProtocolMonitors(MonitorAction action, string msg);
        /// <summary>
        /// NotifyDeviceListeners passes the command number and an optional payload, such as a
        /// device or a file-copy state value.
        /// </summary>
        public delegate void DeviceEventNotifications(ECommandNumber eventType, object obj);
        /// <summary>
        /// Signature for subscribers added through the ProtocolMonitors event.
        /// </summary>
        public delegate void ProtocolMonitorCallback(MonitorAction action, string strProtocolMsg);

        #endregion

        #region FIELDS

        /// <summary>
        /// ShutDown sets it and nothing clears it; OnCONACallback checks it and answers native
        /// callbacks with a cancelled result once it is set.
        /// </summary>
        private static bool s_shutdown = false;

        /// <summary>
        /// Static, so the first-query selection of a connected device in GetDevices runs once per
        /// process, not once per instance.
        /// </summary>
        private static bool s_startUpDeviceListingDone = false;
        /// <summary>
        /// SyncAllConnected sets it after its first run with the module ready, so later calls do
        /// nothing.
        /// </summary>
        private static bool s_startUpSyncDone = false;

        // Store device callbacks to minimize memory leaks
        private static DeviceCONACallbackListener s_DeviceCONACallbacks;
        /// <summary>
        /// OnProtocolMonitorCallback invokes it and checks it for null first, because it stays null
        /// while no instance is subscribed.
        /// </summary>
        private static DeviceProtocolMonitors s_ProtocolMonitorCallbacks;

        /// <summary>
        /// Set by InitializeModule; notifications, connection events and syncs enqueue their
        /// commands here.
        /// </summary>
        private IEngine m_engine;
        private ISettings m_settings;
        /// <summary>
        /// Null until GetDevices builds it, and null again after a started or error callback saves
        /// and drops it; null is how the code marks that the next query must rebuild.
        /// </summary>
        private List<IDevice> m_devices;
        /// <summary>
        /// The device whose FileOperations event is hooked; SetActiveDevice and RemoveDevice unhook
        /// the handler before they replace or clear it.
        /// </summary>
        private Device.Device m_activeDevice;
        /// <summary>
        /// Module-local queue filled by OnPhoneCommEvent and drained in Run through a
        /// PhoneCommMessageHandler.
        /// </summary>
        private CommandQueue m_phoneCommQueue;
        /// <summary>
        /// While false, NotifyDeviceListeners skips the engine queue, protocol messages are dropped
        /// and SyncAllConnected does nothing.
        /// </summary>
        private bool m_fReadyToOperate;
        /// <summary>
        /// Direct subscribers; NotifyDeviceListeners calls them whether or not the module is ready.
        /// </summary>
        private DeviceEventNotifications m_deviceListeners;
        private ProtocolMonitorCallback m_protocolMonitorListeners;

        // Used for shutdown notification without using system events and possibly blocking
        public static bool IsShuttingDown
        {
            get { return s_shutdown; }
        }

        public static bool IsStartUpSyncDone
        {
            get { return s_startUpSyncDone; }
        }

        #endregion

        #region NESTED TYPES

        /// <summary>
        /// Persists the device list as an XML file in the user folder and keeps an encrypted copy
        /// of it, using the Encrypt and Decrypt methods it inherits from FileCryptoService.
        /// </summary>
        private class DeviceStorer : FileCryptoService
        {
            #region NESTED TYPES
            
            /// <summary>
            /// Shape of the success and failure writers that SecureWrite chooses between for one
            /// field.
            /// </summary>
            private delegate void ContextWriter(XmlWriter writer, string content);

            /// <summary>
            /// Names of the stored layout: a devices root with a version attribute, holding device
            /// elements whose children come in a fixed order that ReadDevice reads by position.
            /// </summary>
            private sealed class DeviceStorage
            {
                public static readonly String Devices = "devices";
                public static readonly String Version = "version";
                public static readonly String Device = "device";
                public static readonly String SerialNumber = "serialnumber";
                public static readonly String FriendlyName = "friendlyname";
                public static readonly String Model = "model";
                public static readonly String Active = "active";
                public static readonly String Network = "network";
                public static readonly String Client = "client";
                public static readonly String Software = "software";
                public static readonly String Hardware = "hardware";
                public static readonly String FamilyUid = "familyUid";
                public static readonly String VersionInfo = "versioninfo";
                public static readonly String FileSysOk = "filesysok";
                public static readonly String ThemeFileName = "themeFileName";
            }

            #endregion

            #region FIELDS

            /// <summary>
            /// The owner whose Settings give the folder and whose device list and active device
            /// ReadDevice fills.
            /// </summary>
            private PhoneComm m_phoneComm;

            #endregion

            #region PROPERTIES

            private String StoragePath
            {
                // A devices.bin file in the same folder; GetXMLDevices deletes it before loading,
                // and nothing here writes it.
                get { return m_phoneComm.Settings.UserFolder + Path.DirectorySeparatorChar + "devices.bin"; }
            }

            private String CryptStoragePath
            {
                // Encrypted copy, written from the XML file after every save attempt and decrypted
                // back only when the XML file is missing.
                get { return m_phoneComm.Settings.UserFolder + Path.DirectorySeparatorChar + "devices"; }
            }

            private String XmlStoragePath
            {
                // The plain XML file that SaveXMLDevices writes and GetXMLDevices reads; nothing
                // here deletes it after encryption.
                get { return m_phoneComm.Settings.UserFolder + Path.DirectorySeparatorChar + "devices.xml"; }
            }

            #endregion

            #region CONSTRUCTORS
            
            internal DeviceStorer(PhoneComm phc)
            {
                m_phoneComm = phc;
            }

            #endregion

            #region METHODS

            /// <summary>
            /// Reads one device element and adds it to the owner's list. It returns false when an
            /// XmlException occurs, and that is also how the loop in GetXMLDevices ends, because
            /// ReadStartElement throws once the closing devices tag comes instead of another
            /// device.
            /// </summary>
            private bool ReadDevice(XmlReader reader,
                                    int devicesFormat)
            {
                TRACE.START(this);
                bool read = false;
                try
                {
                    String sn;
                    String friendlyName;
                    String model;
                    String network;
                    String client;
                    String familyUid = "N/A";
                    String versionInfo = null;
                    String themeFileName = null;
                    bool fActive = false;
                    bool fOpenOk = false;

                    // Children are read by position: active, serialnumber, friendlyname and model
                    // must come first and in that order, or ReadElementString throws and the
                    // device is not added.
                    reader.ReadStartElement(DeviceStorage.Device);

                    // Any text other than exactly "true", including "True", reads as inactive.
                    fActive = reader.ReadElementString(DeviceStorage.Active).Equals("true");
                    sn = reader.ReadElementString(DeviceStorage.SerialNumber);
                    friendlyName = reader.ReadElementString(DeviceStorage.FriendlyName);
                    model = reader.ReadElementString(DeviceStorage.Model);

                    // The network element is kept as a raw string of its outer XML, which
                    // SaveXMLDevices writes back unchanged with WriteRaw.
                    using (XmlReader subReader = reader.ReadSubtree())
                    {
                        subReader.MoveToContent();
                        network = subReader.ReadOuterXml();
                        subReader.Close();
                        // Closing the subtree reader leaves the outer reader still on the network
                        // element's last node; this Read moves past it so the client element
                        // becomes current.
                        reader.Read();
                    }

                    using (XmlReader subReader = reader.ReadSubtree())
                    {
                        subReader.MoveToContent();
                        // The client element is captured the same way, as raw outer XML including
                        // its own tag.
                        client = subReader.ReadOuterXml();
                        subReader.Close();
                        reader.Read();
                    }

                    // Each format version adds fields at the end: 1 adds familyUid, 2 adds
                    // versioninfo, 3 adds filesysok and themeFileName, and older files get
                    // defaults. For example, a file with version="2" reads familyUid and
                    // versioninfo but gets fOpenOk true and an empty theme name.
                    if (devicesFormat >= 1)
                    {
                        familyUid = reader.ReadElementString(DeviceStorage.FamilyUid);
                    }
                    // If previous format version (no familyUid), set DP2 one (for OTA help so hardcoded :-|)
                    else
                    {
                        familyUid = "0x20001a4a";
                    }

                    if (devicesFormat >= 2)
                    {
                        versionInfo = reader.ReadElementString(DeviceStorage.VersionInfo);
                    }
                    // If earlier format, set versioninfo one and force update---assume that newer os always higher
                    else
                    {
                        versionInfo = "0.0";
                    }

                    if (devicesFormat >= 3)
                    {
                        fOpenOk = reader.ReadElementString(DeviceStorage.FileSysOk).Equals("true");
                        themeFileName = reader.ReadElementString(DeviceStorage.ThemeFileName);
                    }
                    // If earlier format, fake the filesys open flag to be open and skip update.
                    else
                    {
                        fOpenOk = true;
                        themeFileName = String.Empty;
                    }

                    // Expects the device end tag right after the last field of this version; an
                    // extra element makes this throw, and the device is then not added.
                    reader.ReadEndElement();
                    // Built from stored strings only; no native query happens here.
                    Device.Device dev = new Device.Device(sn,
                                                          friendlyName,
                                                          model,
                                                          network,
                                                          client,
                                                          familyUid,
                                                          versionInfo,
                                                          fOpenOk,
                                                          themeFileName);

                    // Contains uses the Device's equality, so when GetDevices has already added a
                    // matching connected device, the stored one is skipped and the connected
                    // instance stays.
                    if (!m_phoneComm.m_devices.Contains(dev))
                    {
                        m_phoneComm.m_devices.Add(dev);
                    }
                    
                    // SetActiveDevice finds the device with IndexOf, which uses the same equality
                    // as Contains, so a matching connected instance becomes active rather than
                    // this stored copy; the call also runs the sanity check and hooks
                    // file-operation events.
                    if (fActive)
                    {
                        m_phoneComm.SetActiveDevice(dev);
                    }

                    read = true;
                }
                catch (XmlException e)
                {
                    TRACE.LINE(e.Message);
                }

                TRACE.END(this);
                return read;
            }

            /// <summary>
            /// Loads stored devices into the owner's list. Any exception is traced, and devices
            /// added before it stay in the list.
            /// </summary>
            public void GetXMLDevices()
            {
                TRACE.START(this);

                // Delete the *.bin-file just to be sure
                if (File.Exists(StoragePath)) File.Delete(StoragePath);

                // Decryption happens only when the XML file is absent, so an existing devices.xml
                // is read as it is and the encrypted copy only restores a missing one.
                if (!File.Exists(XmlStoragePath)) this.Decrypt(CryptStoragePath,
                                                               XmlStoragePath);
                try
                {
                    // The stream passes to the reader: CloseInput makes disposing the reader close
                    // the file.
                    FileStream file = new FileStream(XmlStoragePath,
                                                     FileMode.Open);
                    XmlReaderSettings settings = new XmlReaderSettings();
                    settings.IgnoreWhitespace = true;
                    settings.CloseInput = true;

                    using (XmlReader reader = XmlReader.Create(file,
                                                               settings))
                    {
                        // A root without a version attribute counts as version 0 and gets every
                        // default in ReadDevice.
                        int fileVersion = 0;
                        reader.MoveToContent();
                        if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                if (reader.Name.Equals(DeviceStorage.Version))
                                {
                                    // Convert.ToInt32 throws on a non-numeric value; the outer
                                    // catch traces it and no devices are loaded.
                                    fileVersion = Convert.ToInt32(reader.Value);
                                }
                            }
                        }

                        reader.ReadStartElement(DeviceStorage.Devices);
                        // The empty body is intended: ReadDevice does the work and returns false
                        // to end the loop.
                        while (ReadDevice(reader,
                                          fileVersion))
                        {
                        }

                        reader.ReadEndElement();

                        reader.Close();
                    }
                }
                catch (Exception e)
                {
                    TRACE.LINE(e.ToString());
                }

                TRACE.END(this);
            }

            /// <summary>
            /// Writes a client element with empty software and hardware children, so the file still
            /// holds the client element ReadDevice expects in that position.
            /// </summary>
            private void WriteClientStructure(XmlWriter writer)
            {
                writer.WriteStartElement(DeviceStorage.Client);
                writer.WriteElementString(DeviceStorage.Software,
                                          String.Empty);
                writer.WriteElementString(DeviceStorage.Hardware,
                                          String.Empty);
                writer.WriteEndElement();
            }

            /// <summary>
            /// Picks OnFailure for null, empty, "N/A" or "error" and OnSuccess otherwise, so
            /// placeholder values are not stored as real data. For example, a FamilyUid of "N/A" is
            /// written as an empty familyUid element.
            /// </summary>
            private void SecureWrite(XmlWriter writer,
                                     String stringContent,
                                     ContextWriter OnSuccess,
                                     ContextWriter OnFailure)
            {
                if (String.IsNullOrEmpty(stringContent) ||
                    stringContent.Equals("N/A") ||
                    stringContent.Equals("error"))
                {
                    OnFailure(writer, stringContent);
                }
                else
                {
                    OnSuccess(writer, stringContent);
                }
            }

            private void OnClientInfoSuccess(XmlWriter writer, String content)
            {
                // Writes the stored client fragment unescaped, mirroring the ReadOuterXml capture
                // in ReadDevice.
                writer.WriteRaw(content);
            }

            private void OnClientInfoFailure(XmlWriter writer, String content)
            {
                WriteClientStructure(writer);
            }

            private void OnNetworkSuccess(XmlWriter writer, String content)
            {
                writer.WriteRaw(content);
            }

            /// <summary>
            /// Writes an empty network element so the reader still finds one in that position.
            /// </summary>
            private void OnNetworkFailure(XmlWriter writer, String content)
            {
                writer.WriteStartElement(DeviceStorage.Network);
                writer.WriteString(String.Empty);
                writer.WriteEndElement();
            }

            private void OnFamilyUidSuccess(XmlWriter writer, String content)
            {
                writer.WriteElementString(DeviceStorage.FamilyUid,
                                          content);
            }

            private void OnFamilyUidFailure(XmlWriter writer, String content)
            {
                writer.WriteElementString(DeviceStorage.FamilyUid,
                                          String.Empty);
            }

            private void OnVersionInfoSuccess(XmlWriter writer, String content)
            {
                // If failure, GetDevice returns "0.0" which we have to transform
                // to empty string to match failure handler----otherwise, we'd write
                // "0.0" to XML when client software is older than CA and then on
                // read, a perceived change would be detected causing looping!!!
                if (content.Equals("0.0"))
                {
                    writer.WriteElementString(DeviceStorage.VersionInfo,
                                              String.Empty);
                }
                else
                {
                    writer.WriteElementString(DeviceStorage.VersionInfo,
                                              content);
                }
            }

            private void OnVersionInfoFailure(XmlWriter writer, String content)
            {
                writer.WriteElementString(DeviceStorage.VersionInfo,
                                          String.Empty);
            }

            /// <summary>
            /// Writes every device in the version 3 layout, overwriting the XML file; whether or
            /// not that succeeds, the finally block then encrypts the file into the encrypted copy.
            /// </summary>
            internal void SaveXMLDevices(List<IDevice> devices,
                                         IDevice activeDevice)
            {
                TRACE.START(this);
                try
                {
                    XmlWriterSettings settings = new XmlWriterSettings();
                    settings.Indent = true;
                    settings.IndentChars = "  ";
                    settings.Encoding = Encoding.UTF8;
                    settings.CloseOutput = true;

                    using (XmlWriter writer = XmlWriter.Create(XmlStoragePath,
                                                               settings))
                    {
                        writer.WriteStartElement(DeviceStorage.Devices);
                        // Matches the highest version ReadDevice understands, so a saved file
                        // reads back with every field.
                        writer.WriteAttributeString(DeviceStorage.Version,
                                                    "3");

                        // A null or empty list still writes an empty devices root, so a later load
                        // finds no devices instead of failing.
                        if (devices != null && devices.Count > 0)
                        {
                            foreach (IDevice device in devices)
                            {
                                writer.WriteStartElement(DeviceStorage.Device);

                                // Reference comparison on the interface, so only the very instance
                                // passed as activeDevice is marked true.
                                writer.WriteElementString(DeviceStorage.Active,
                                                          device == activeDevice ? "true" : "false");
                                writer.WriteElementString(DeviceStorage.SerialNumber,
                                                          device.SerialNumber);
                                writer.WriteElementString(DeviceStorage.FriendlyName,
                                                          device.FriendlyName);
                                writer.WriteElementString(DeviceStorage.Model,
                                                          device.Model);
                                // Each optional field has its own try, so an offline exception
                                // writes that field's failure form and the rest of the device
                                // still follows in order.
                                try
                                {
                                    SecureWrite(writer,
                                                device.ClientInfo,
                                                new ContextWriter(OnClientInfoSuccess),
                                                new ContextWriter(OnClientInfoFailure));
                                }
                                // This is a AldavoProvder issue---OTA does not give out client information
                                // in offline mode.
                                catch (OperationInvalidInOfflineException)
                                {
                                    this.OnClientInfoFailure(writer,
                                                             String.Empty);
                                }

                                try
                                {
                                    SecureWrite(writer,
                                                device.NetworkInfo,
                                                new ContextWriter(OnNetworkSuccess),
                                                new ContextWriter(OnNetworkFailure));
                                }
                                // This is a AldavoProvder issue---OTA does not network information
                                // in offline mode.
                                catch (OperationInvalidInOfflineException)
                                {
                                    this.OnNetworkFailure(writer,
                                                             String.Empty);
                                }

                                try
                                {
                                    SecureWrite(writer,
                                                device.FamilyUid,
                                                new ContextWriter(OnFamilyUidSuccess),
                                                new ContextWriter(OnFamilyUidFailure));
                                }
                                // This is a AldavoProvder issue---OTA does not give out familyUid
                                // in offline mode.
                                catch (OperationInvalidInOfflineException)
                                {
                                    this.OnFamilyUidFailure(writer,
                                                            String.Empty);
                                }

                                try
                                {
                                    SecureWrite(writer,
                                                device.VersionInfo,
                                                new ContextWriter(OnVersionInfoSuccess),
                                                new ContextWriter(OnVersionInfoFailure));
                                }
                                // This is a AldavoProvder issue---OTA does not give version information
                                // in offline mode.
                                catch (OperationInvalidInOfflineException)
                                {
                                    this.OnVersionInfoFailure(writer,
                                                             String.Empty);
                                }

                                // This cannot be read, although not in offline mode!
                                writer.WriteElementString(DeviceStorage.FileSysOk,
                                                          device.IsFileSystemOpen ? "true" : "false");

                                writer.WriteElementString(DeviceStorage.ThemeFileName,
                                                          device.ThemeFileName);

                                writer.WriteEndElement();
                            }
                        }

                        writer.WriteEndElement();
                        writer.Flush();
                        writer.Close();
                    }
                }
                catch (Exception e)
                {
                    TRACE.LINE(e.ToString());
                }
                finally
                {
                    // Always just encrypt the stuff, this is data that is good to have.
                    this.Encrypt(XmlStoragePath,
                                 CryptStoragePath);
                }

                TRACE.END(this);
            }

            #endregion
        }

        #endregion

        #region NATIVE fields
        
        #endregion

        #region CONSTRUCTORS

        #region NATIVE constructors

        /// <summary>
        /// Static event over the shared delegate; Synchronized on static accessors locks on the
        /// type, so adds and removes made through this event are serialized.
        /// </summary>
        private static event DeviceCONACallbackListener DeviceCONACallbacks
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                s_DeviceCONACallbacks += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                s_DeviceCONACallbacks -= value;
            }
        }

        private static event DeviceProtocolMonitors ProtocolMonitorCallbacks
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                s_ProtocolMonitorCallbacks += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                s_ProtocolMonitorCallbacks -= value;
            }
        }

        /// <summary>
        /// Opens the shared native session. The first client gets the device-management and
        /// file-system singletons, initializes them and opens the device-management handle, and
        /// later calls only raise the client count. Every call, including later ones, registers the
        /// notify and protocol-monitor callbacks again.
        /// </summary>
        private static void Initialize()
        {
            #region TRACE

            TRACE.START("Initialize",
                        "PhoneComm");

            #endregion
            if (s_clientCount <= 0 )
            {
				s_connapi = CONA30DeviceMgmt.GetInstance();
				s_filesys = CONA30FileSys.GetInstance();
				
				s_connapi.Initialize();
				s_filesys.Initialize();
                // DeviceManagement object handle
                unsafe
                {
                    // fixed pins the static handle field so OpenDM receives a stable pointer to
                    // it.
                    fixed (IntPtr* pH_DeviceMgmt = &s_hDeviceMgmt)
                    s_connapi.OpenDM(pH_DeviceMgmt);
                }
            }
            s_clientCount++;

            // register NotifyCallback
            s_pfnNotify = OnCONACallback;
            s_connapi.RegisterNotifyCallback(s_hDeviceMgmt,
                                             0u,
                                             s_pfnNotify);

            s_pfnMonitor = new CONA30FileSys_ProtocolMonitorCallback(OnProtocolMonitorCallback);
            s_filesys.RegisterProtocolMonitor(16u,
                                              s_pfnMonitor);

            #region TRACE
                            
            TRACE.END("Initialize",
                        "PhoneComm");

            #endregion
        }

        /// <summary>
        /// Reverses Initialize: it unregisters both callbacks and lowers the client count, and only
        /// when the count reaches zero does it close the handle and terminate both interfaces.
        /// </summary>
        private static void Uninitialize()
        {

            #region TRACE

            TRACE.START("Uninitialize",
                        "PhoneComm");

            #endregion

            // unregister NotifyCallback
            s_filesys.RegisterProtocolMonitor(32u,
                                              s_pfnMonitor);

            s_connapi.RegisterNotifyCallback(s_hDeviceMgmt,
                                             1u,
                                             s_pfnNotify);

            // Release DeviceManagement object handle
            s_clientCount--;
            if (s_clientCount == 0)
            {
                unsafe
                {
                    fixed (IntPtr* pH_DeviceMgmt = &s_hDeviceMgmt)
                        s_connapi.CloseDM(pH_DeviceMgmt);
                }
                s_filesys.Terminate();
                s_connapi.Terminate();
            }

            #region TRACE
                            
            TRACE.END("Uninitialize",
                        "PhoneComm");

            #endregion
        }

        #endregion
        
        /// <summary>
        /// A public parameterless constructor is required for all implementing modules.
        /// </summary>
        public PhoneComm()
        {
            #region TRACE

            TRACE.START(this);

            #endregion

                    // Runs before this instance subscribes, so the native session exists before
                    // its handlers are attached; m_engine and m_settings stay null until
                    // InitializeModule.
                    Initialize();

                    // Register PhoneComm event callbacks
                    s_DeviceCONACallbacks += new DeviceCONACallbackListener(PhoneComm_DeviceCONACallbackEvents);
                    // Each instance's handlers join the static delegates, so every subscribed
                    // instance receives every native device and protocol callback.
                    s_ProtocolMonitorCallbacks += new DeviceProtocolMonitors(PhoneComm_ProtocolMonitorCallbacks);

            #region TRACE
                            
            TRACE.END(this);

            #endregion
        }


        #endregion

        /// <summary>
        /// The destructor will be called when the application closes, or mustn't exist.
        /// All memory should be freed at this point.
        /// </summary>
        ~PhoneComm()
        {
            #region TRACE

            // Runs when the garbage collector finalizes the instance, undoing InitializeModule's
            // listeners, this instance's static subscriptions and one Initialize count.
            TRACE.START(this);

            #endregion
            // Remove event callback listeners
            m_engine.EngineDispatcher.PhoneCommEvent.RemoveListener(OnPhoneCommEvent);

            m_settings.RemoveListener(OnSettingsChanged);

            
            // Removing a new delegate instance works because delegate equality compares target and
            // method, so this instance's own handler is taken out.
            s_DeviceCONACallbacks -= new DeviceCONACallbackListener(PhoneComm_DeviceCONACallbackEvents);
            s_ProtocolMonitorCallbacks -= new DeviceProtocolMonitors(PhoneComm_ProtocolMonitorCallbacks);

            
                Uninitialize();


            #region TRACE
                            
            TRACE.END(this);

            #endregion
        }

        #region METHODS
        #region DISPATCHER

        #region Full Properties
        /// <summary>
        /// Synchronized instance accessors lock on this PhoneComm instance while they change the
        /// listener chain.
        /// </summary>
        public event DeviceEventNotifications DeviceListeners
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                m_deviceListeners += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                m_deviceListeners -= value;
            }
        }

        public event ProtocolMonitorCallback ProtocolMonitors
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                m_protocolMonitorListeners += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                m_protocolMonitorListeners -= value;
            }
        }
        #endregion

        #region Full Methods

        /// <summary>
        /// Must be called before Run or any event that reaches the engine: it stores engine and
        /// settings, subscribes to the engine's PhoneComm events and to settings changes, and
        /// creates the module queue with queueLimit and a handler bound to this module.
        /// </summary>
        public void InitializeModule(IEngine engine,
                     int queueLimit,
                     ISettings settings)
        {
            m_engine = engine;
            m_engine.EngineDispatcher.PhoneCommEvent.AddListener(OnPhoneCommEvent);

            m_settings = settings;
            m_settings.AddListener(OnSettingsChanged);

            m_phoneCommQueue = new CommandQueue(new PhoneCommMessageHandler(this),
            queueLimit);
        }

        public IEngine Engine
        {
            get { return m_engine; }
        }

        public ISettings Settings
        {
            get { return m_settings; }
        }
        #endregion
        #endregion

        #region AbstractRunnable

        /// <summary>
        /// Signals m_startEvent before entering the queue loop, so a waiter can go on once the
        /// thread runs; HandleQueue then processes commands on this thread, and ShutDown calls
        /// StopQueue on the same queue.
        /// </summary>
        protected override void Run()
        {
            #region TRACE
            TRACE.START(this);            
            #endregion

            m_startEvent.Set();

            // Handle the queue.
            m_phoneCommQueue.HandleQueue();

            #region TRACE
            TRACE.END(this);
            #endregion
        }

        #endregion

        #region DEVICES

        #region EVENTS

        /// <summary>
        /// Two paths. When ready, the event becomes a CommandItem on the engine queue, with the
        /// payload set only when non-null and any failure swallowed. Direct listeners are then
        /// called in every case, and their exceptions are traced rather than thrown back to the
        /// caller.
        /// </summary>
        private void NotifyDeviceListeners(ECommandNumber eventType,
                                           Object obj)
        {
            if (ReadyToOperate)
            {
                try
                {
                    // Enqueue the command to the main queue.
                    CommandItem item = new CommandItem(eventType);

                    if (obj != null)
                    {
                        item.Object = obj;
                    }

                    m_engine.EnqueueCommand(item);
                }
                catch
                {
                }
            }

            try
            {
                if (m_deviceListeners != null)
                {
                    m_deviceListeners(eventType, obj);
                }
            }
            catch (Exception e)
            {
                TRACE.LINE(e.ToString());
            }
        }

        /// <summary>
        /// Copies the native device structure into managed memory, then walks its dwNumberOfItems
        /// connection-info entries laid out back to back from pItems. For example, with two entries
        /// of marshalled size S, it reads at pItems and at pItems + S. It frees nothing; pDevice
        /// stays the caller's.
        /// </summary>
        private Device.Device CreateDeviceFromPtr(IntPtr pDevice)
        {
            CONAPI_DEVICE cd = (CONAPI_DEVICE)Marshal.PtrToStructure(pDevice, typeof(CONAPI_DEVICE));

            List<CONAPI_CONNECTION_INFO> cci = new List<CONAPI_CONNECTION_INFO>();
            IntPtr pItem = cd.pItems;
            for (uint i = 0; i < cd.dwNumberOfItems; i++)
            {
                CONAPI_CONNECTION_INFO obj =
                    (CONAPI_CONNECTION_INFO)Marshal.PtrToStructure(pItem,
                                                                   typeof(CONAPI_CONNECTION_INFO));
                cci.Add(obj);
                pItem = (IntPtr)((int)pItem + Marshal.SizeOf(typeof(CONAPI_CONNECTION_INFO)));
            }

            Device.Device device = new Aldavo.PhoneComm.Device.Device(cd,
                                                                   cci);

            return device;
        }

        /// <summary>
        /// Queries one device by serial number and puts a fresh instance into the list; GetDevice
        /// returning 0 counts as success, and any other result leaves device null.
        /// </summary>
        public void CreateDevice(String pstrSN)
        {
            IntPtr pDevice = IntPtr.Zero;
            IDevice device = null;

            try
            {
                pDevice = Marshal.AllocHGlobal(Marshal.SizeOf(typeof(CONAPI_DEVICE)));
                if (0 == s_connapi.GetDevice(s_hDeviceMgmt,
                                             pstrSN,
                                             pDevice))
                {
                    device = CreateDeviceFromPtr(pDevice);
                }

                if (device != null)
                {
                    // Removing before adding replaces a stored instance equal to this one with the
                    // freshly queried data and moves it to the end of the list.
                    if (m_devices.Contains(device))
                    {
                        m_devices.Remove(device);
                    }

                    m_devices.Add(device);

                    // The ActiveDevice getter falls back to the first listed device when none is
                    // set, so this compares against that device; activation goes through an
                    // ACTIVATE_DEVICE command instead of a direct SetActiveDevice call.
                    if ((ActiveDevice == null || ActiveDevice.Equals(device)))
                    {
                        CommandItem cmd = new CommandItem(ECommandNumber.ACTIVATE_DEVICE);
                        cmd.Object = device;
                        m_engine.EnqueueCommand(cmd);
                    }

                    // The property is read only for the effect of reading it; the value is
                    // discarded.
                    _ = device.NetworkInfo;

                    NotifyDeviceListeners(ECommandNumber.DEVICE_ADDED,
                                          device);
                }
            }
            finally
            {
                // Runs even when GetDevice or device creation throws, so the unmanaged buffer is
                // released on every path.
                Marshal.FreeHGlobal(pDevice);
                pDevice = IntPtr.Zero;
            }

            // Queued whenever no exception escaped, including when GetDevice failed and the
            // payload is null.
            CommandItem post = new CommandItem(ECommandNumber.DEVICE_CHANGE_POST);
            post.Object = device;
            m_engine.EnqueueCommand(post);
        }

        /// <summary>
        /// Handles device events from PCCS.
        /// </summary>
        /// <param name="dwStatus">The type of event.</param>
        /// <param name="pstrSN">The serial number of the device.</param>
        private void PhoneComm_DeviceCONACallbackEvents(uint dwStatus,
                                                        String pstrSN)
        {
            // The raw status is mapped through GetCallbackStatus before the switch; results not
            // listed below are only traced.
            DeviceEvent code = (DeviceEvent)s_connapi.GetCallbackStatus(dwStatus);
            switch (code)
            {
                // PCCS has been started and Sync thread offers recognition of new device
                case DeviceEvent.CONA_RESULT_STARTED:
                    {
                        // Saving before Clear and null puts the list being dropped on disk; the
                        // next GetDevices call rebuilds it from native and stored data.
                        DeviceStorer storer = new DeviceStorer(this);
                        storer.SaveXMLDevices(m_devices,
                                              m_activeDevice);
                        m_devices.Clear();
                        m_devices = null;
                        NotifyDeviceListeners(ECommandNumber.SYNC_END,
                                              null);
                        break;
                    }
                case DeviceEvent.CONA_RESULT_CONNECTED:
                    {
                        // In case of initial start the sync has not been started and an arriving device
                        // will start an explicit one for it. In the other case a --sync all-- initiates
                        // an explicit sync thread and this will be null then.
                        CommandItem sd = new CommandItem(ECommandNumber.SYNC_DEVICE);
                        // The command carries the serial number string, not a device object.
                        sd.Object = pstrSN;
                        m_engine.EnqueueCommand(sd);

                        break;
                    }
                case DeviceEvent.CONA_RESULT_DISCONNECTED:
                    {
                        IDevice device = null;

                        // Mark current device as disconnected
                        Aldavo.PhoneComm.Device.Device d = null;
                        int i;
                        // Linear search by serial number. When nothing matches, i ends equal to
                        // Count while d still holds the last device checked, so the check on i
                        // below decides whether there was a match.
                        for (i = 0; m_devices != null && i < m_devices.Count; i++)
                        {
                            d = (Aldavo.PhoneComm.Device.Device)m_devices[i];
                            if (d.SerialNumber.Equals(pstrSN))
                            {
                                break;
                            }
                        }

                        // A serial number not in the list, or no list, marks no device
                        if (m_devices != null && i < m_devices.Count)
                        {
                            device = (IDevice)d;
                            // The device is marked disconnected but stays in the list, so it is
                            // still listed as known.
                            d.SetDisconnected();
                            m_devices[i] = d;
                        }

                        // Sent even when nothing matched, with a null payload.
                        NotifyDeviceListeners(ECommandNumber.DEVICE_REMOVED,
                                              device);
                        break;
                    }
                case DeviceEvent.CONA_RESULT_ERROR:
                    {
                        IDevice device = null;

                        // Same serial lookup as the disconnect case; device stays null when no
                        // entry matches.
                        foreach (Aldavo.PhoneComm.Device.Device d in m_devices)
                        {
                            if (d.SerialNumber.Equals(pstrSN))
                            {
                                device = (IDevice)d;
                                break;
                            }
                        }

                        // As in the started case, the list is saved and dropped so the next query
                        // rebuilds it.
                        DeviceStorer storer = new DeviceStorer(this);
                        storer.SaveXMLDevices(m_devices,
                                              m_activeDevice);
                        m_devices.Clear();
                        m_devices = null;

                        NotifyDeviceListeners(ECommandNumber.COMMUNICATION_FAIL,
                                              device);
                        break;
                    }
                default:
                    {
                        TRACE.LINE(s_connapi.GetCallbackStatus(dwStatus).ToString());
                        break;
                    }
            }
        }

        /// <summary>
        /// Queued to the engine only when ready, with the action in Object and the text in Object2;
        /// otherwise the message is dropped. Direct ProtocolMonitors subscribers are not called
        /// here.
        /// </summary>
        private void PhoneComm_ProtocolMonitorCallbacks(MonitorAction dwAction,
                                                        String strProtocolMsg)
        {
            if (ReadyToOperate)
            {
                CommandItem item = new CommandItem(ECommandNumber.PROTOCOL_MSG);
                item.Object = dwAction;
                item.Object2 = strProtocolMsg;
                m_engine.EnqueueCommand(item);
            }
        }

        private void OnPhoneCommEvent(CommandItem item,
                                      IEngine engine,
                                      ISettings settings)
        {
            // Engine dispatcher events move onto this module's own queue, which Run processes
            // through HandleQueue.
            m_phoneCommQueue.EnqueueCommand(item);
        }

        /// <summary>
        /// Subscribed in InitializeModule; a settings change causes no action in this module.
        /// </summary>
        private void OnSettingsChanged()
        {
        }

        #endregion

        /// <summary>
        /// Asks for the device count, allocates one buffer for that many CONAPI_DEVICE entries and
        /// lets GetDevices fill it, passing the count by pointer so the call can change it.
        /// </summary>
        private unsafe void GetCurrentlyConnectedDevices()
        {
            TRACE.START(this);
            PCCSErrors rv = PCCSErrors.CONA_OK;

            //Device stuff
            int dwNumberOfItems = 0;

            rv = (PCCSErrors)s_connapi.GetDeviceCount(s_hDeviceMgmt,
                                                      &dwNumberOfItems);   //IN
            // No buffer is allocated when the count call fails or reports zero devices.
            if (PCCSErrors.CONA_OK == rv && dwNumberOfItems > 0)
            {
                IntPtr pDevices = Marshal.AllocHGlobal(dwNumberOfItems * Marshal.SizeOf(typeof(CONAPI_DEVICE)));
                IntPtr pDeviceTmp = pDevices;

                rv = (PCCSErrors)s_connapi.GetDevices(s_hDeviceMgmt,
                                                      &dwNumberOfItems,
                                                      pDevices); //IN

                // The loop does not run when GetDevices failed, so nothing is read from an
                // unfilled buffer.
                for (int i = 0; (PCCSErrors.CONA_OK == rv && i < dwNumberOfItems); i++)
                {
                    try
                    {
                        Device.Device device = CreateDeviceFromPtr(pDeviceTmp);
                        m_devices.Add(device);
                    }
                    catch (Exception e)
                    {
                        TRACE.LINE("An error occured while creating a device. " + e.ToString());
                    }
                    finally
                    {
                        // Advancing in finally keeps the pointer on the next entry even after a
                        // device fails. For example, with three entries where the second throws,
                        // the first and third are added.
                        pDeviceTmp = (IntPtr)((int)pDeviceTmp + Marshal.SizeOf(typeof(CONAPI_DEVICE)));
                    }
                }

                    Marshal.FreeHGlobal(pDevices);
                    pDevices = IntPtr.Zero;
            }

            TRACE.END(this);
        }

        /// <summary>
        /// A DeviceStorer holds no state of its own beyond its owner, so a new one is made for each
        /// load or save.
        /// </summary>
        private void GetKnownDevices()
        {
            TRACE.START(this);

            DeviceStorer storer = new DeviceStorer(this);
            storer.GetXMLDevices();

            TRACE.END(this);
        }

        /// <summary>
        /// Builds the list only while it is null: connected devices first, then stored ones, which
        /// ReadDevice skips when an equal connected device is already present. Listeners get
        /// QUERY_START and a notice after each stage. Later calls return the same list until a
        /// started or error callback drops it.
        /// </summary>
        public List<IDevice> GetDevices()
        {
            TRACE.START(this);
            if (m_devices == null)
            {
                m_devices = new List<IDevice>();

                NotifyDeviceListeners(ECommandNumber.QUERY_START,
                                      null);
                GetCurrentlyConnectedDevices();
                NotifyDeviceListeners(ECommandNumber.QUERY_DONE_CURRENTLY_CONNECTED,
                                      null);
                GetKnownDevices();
                NotifyDeviceListeners(ECommandNumber.QUERY_DONE_KNOWN_CONNECTED,
                                      null);
                // On the first query, select a connected device.
                if (!s_startUpDeviceListingDone)
                {
                    // A choice is made only when a stored active device exists and is
                    // disconnected; the first connected, catalogs-compatible device in list order
                    // then replaces it. With no active device at all, nothing is chosen here.
                    if (m_activeDevice != null && !m_activeDevice.IsConnected)
                    {
                        foreach (IDevice d in m_devices)
                        {
                            if (d.IsConnected && d.IsCatalogsCompatible)
                            {
                                SetActiveDevice(d);
                                break;
                            }
                    }
                }

                    // Set after the first build whatever was chosen, so rebuilds after a started
                    // or error callback keep the stored active device.
                    s_startUpDeviceListingDone = true;
                }
            }

            TRACE.END(this);
            return m_devices;
        }

#region NATIVE methods

        #endregion

        /// <summary>
        /// While the list is null this does nothing, not even notify. If the removed device was
        /// active, its file events are unhooked and the active slot is cleared.
        /// </summary>
        public void RemoveDevice(IDevice device)
        {
            TRACE.START(this);
            if (m_devices != null)
            {
                m_devices.Remove(device);

                if (m_activeDevice != null && m_activeDevice.Equals(device))
                {
                    m_activeDevice.FileOperations -= new Aldavo.PhoneComm.Device.Device.FileOperationListener(activeDevice_FileOperations);
                    m_activeDevice = null;
                }

                NotifyDeviceListeners(ECommandNumber.DEVICE_REMOVED,
                                      device);
            }
            TRACE.END(this);
        }

        /// <summary>
        /// Reads three info properties and discards them, then queues SYNC_START with the device
        /// and a history file path in a folder named after the serial number under the user folder.
        /// </summary>
        public void SyncDevice(IDevice device)
        {
            // Querying these in manual mode.
            _ = device.ClientInfo;
            _ = device.VersionInfo;
            _ = device.DeviceInfo;

            CommandItem cmd = new CommandItem(ECommandNumber.SYNC_START);
            cmd.Object = device;
            // A time-of-day stamp with no date: at 14:05:09 the name is "history_140509.xml", and
            // before ten o'clock the hour has no leading zero.
            String historyFileName = "history" + DateTime.Now.ToString("_%Hmmss") + ".xml";
            String historyPath = m_settings.UserFolder +
                                    "\\" +
                                    device.SerialNumber +
                                    "\\" +
                                 historyFileName;

            cmd.Object2 = historyPath as Object;
            m_engine.EnqueueCommand(cmd);
        }

        /// <summary>
        /// Brings new CA devices into state that is functional with it.
        /// </summary>
        public void SyncAllConnected()
        {
            // Runs at most once per process: it needs the module ready, and it sets the static
            // flag at the end even when no device qualified.
            if (ReadyToOperate && !IsStartUpSyncDone)
            {
                List<IDevice> syncTargets = new List<IDevice>();

                // GetDevices fills m_devices when it is null, so the loop below has a list.
                if (m_devices == null)
                {
                    GetDevices();
                }

                foreach (IDevice device in m_devices)
                {
                    if (device.IsConnected &&
                        device.IsCatalogsCompatible)
                    {
                        // Only sync connected CA-enabled phones
                        syncTargets.Add(device as IDevice);
                    }
                }

                // Targets are collected first and then synced, with a 50 ms pause before each
                // SyncDevice call.
                foreach (IDevice device in syncTargets)
                {
                    // Had a problem where after cold boot, some settings are not saved
                    // because the device disconnected after being synced.
                    Thread.Sleep(50);
                    SyncDevice(device);
                }

                s_startUpSyncDone = true;
            }
        }

        /// <summary>
        /// Nothing in this class sets it; it starts false.
        /// </summary>
        public bool ReadyToOperate
        {
            get { return m_fReadyToOperate; }
            set { m_fReadyToOperate = value; }
        }

        /// <summary>
        /// A read can build the list through GetDevices, with its notifications, whenever the list
        /// is null.
        /// </summary>
        public List<IDevice> Devices
        {
            get { return GetDevices(); }
        }

        public Device.Device ActiveDevice
        {
            // Resolves the active device lazily. It builds the list if needed, which may set the
            // active device from the stored file, then falls back to the first listed device, and
            // throws DeviceNotFoundException when the list is empty. The fallback assigns the
            // field directly, without the sanity check or the file-operation handler that
            // SetActiveDevice adds.
            get
            {
                if (m_activeDevice == null)
                {
                    if (m_devices == null)
                    {
                        GetDevices();
                    }

                    if (m_activeDevice == null)
                    {
                        if (m_devices.Count > 0)
                        {
                            m_activeDevice = (Device.Device)m_devices[0];
                        }
                        else
                        {
                            throw new DeviceNotFoundException();
                        }
                    }
                }

                return m_activeDevice;
            }
        }

        public AldavoError SetActiveDevice(IDevice idevice)
        {
            return this.SetActiveDevice(idevice,
                                        null);
        }

        /// <summary>
        /// A null idevice re-activates the current active device, and any non-null refresh forces
        /// ResetInfos before the sanity check. The sanity-check result is returned, but activation
        /// goes ahead whatever it is. Throws DeviceNotFoundException when the device is not in the
        /// list.
        /// </summary>
        public AldavoError SetActiveDevice(IDevice idevice,
                                        Object refresh)
        {
            TRACE.START(this);
            int  i = -1;
            AldavoError rv = AldavoError.SUCCESS;

            if (idevice == null)
            {
                // When both idevice and m_activeDevice are null, IndexOf looks for null and
                // returns -1 unless the list holds a null, so the call throws below.
                i = m_devices.IndexOf(m_activeDevice);
            }
            else
            {
                i = m_devices.IndexOf(idevice);
            }

            if (-1 == i)
            {
                throw new DeviceNotFoundException();
            }
            Device.Device newActiveDevice = (Device.Device)m_devices[i];
            if (refresh != null)
            {
                newActiveDevice.ResetInfos();
            }
            rv = newActiveDevice.DoSanityCheck();

            // Unhooking before reassigning keeps a single handler when the same device is
            // re-activated, since the add below puts it back once.
            if (m_activeDevice != null)
            {
                // remove the old event handler
                m_activeDevice.FileOperations -= new Aldavo.PhoneComm.Device.Device.FileOperationListener(activeDevice_FileOperations);
                m_activeDevice = null;
            }

            m_activeDevice = newActiveDevice;

            // add the new event handler
            m_activeDevice.FileOperations += new Aldavo.PhoneComm.Device.Device.FileOperationListener(activeDevice_FileOperations);

            TRACE.END(this);
            return rv;
        }

        /// <summary>
        /// Only dwState is passed on as the payload; the transferred and total byte counts are not
        /// forwarded, and requestCancel is left unchanged.
        /// </summary>
        private void activeDevice_FileOperations(ref Boolean requestCancel,
                                                    uint dwFunction,
                                                    uint dwState,
                                                    uint dwTransferredBytes,
                                                    uint dwAllBytes)
        {
            // Notify all listeners in the main application if an copy operation is going on.
            NotifyDeviceListeners(ECommandNumber.FILE_COPY_NOTIFICATION,
                                  dwState);
        }


        #endregion

        #region SHUTDOWN

        /// <summary>
        /// Sets the static shutdown flag first, so native callbacks that arrive during the save are
        /// answered as cancelled; it then saves the list if one is present and stops the module
        /// queue.
        /// </summary>
        public void ShutDown()
        {
            s_shutdown = true;

            // Save whatever device state is there; a list that a started or error event has
            // already saved and dropped is not written over
            if (m_devices != null)
            {
                DeviceStorer storer = new DeviceStorer(this);
                storer.SaveXMLDevices(m_devices,
                                      m_activeDevice);
            }

            m_phoneCommQueue.StopQueue();
        }

        #endregion

        #endregion

        #region NATIVE METHOD DETAILS

        /// <summary>
        /// Process-wide interface singletons shared by all instances, set by the first Initialize
        /// call.
        /// </summary>
        private static ICONA30DeviceMgmt s_connapi = null;
        private static ICONA30FileSys s_filesys = null;

        /// <summary>
        /// Counts Initialize calls not yet matched by Uninitialize; the native session opens on the
        /// first and closes when the count returns to zero.
        /// </summary>
        private static int s_clientCount = 0;
        /// <summary>
        /// Static fields keep both callback delegates referenced for as long as the native side
        /// holds them.
        /// </summary>
        private static CONA30DeviceMgmt_DeviceCallback s_pfnNotify = null;
        private static CONA30FileSys_ProtocolMonitorCallback s_pfnMonitor = null;

        /// <summary>
        /// Internal, so other types in the assembly can pass the shared device-management handle to
        /// native calls.
        /// </summary>
        internal static IntPtr s_hDeviceMgmt = IntPtr.Zero;   // handle of DeviceManagement

        /// <summary>
        /// Static entry point given to the native library. During shutdown it returns
        /// ECONA_CANCELLED without forwarding; otherwise it forwards to every subscribed instance
        /// and returns CONA_OK.
        /// </summary>
        private static UInt32 OnCONACallback(uint dwStatus,
                                             String pstrSN )
        {
            #region TRACE

            TRACE.START("OnDeviceCallback",
                        "PhoneComm");

            #endregion

            if (IsShuttingDown)
            {
                return (uint)PCCSErrors.ECONA_CANCELLED;
            }

            if (s_DeviceCONACallbacks != null)
            {
                s_DeviceCONACallbacks(dwStatus,
                                      pstrSN);
            }

            #region TRACE

            TRACE.END("OnDeviceCallback",
                        "PhoneComm");

            #endregion

            return (uint)PCCSErrors.CONA_OK;
        }

        /// <summary>
        /// Copies dwDataSize bytes from native memory, parses them as XML with no resolver, so no
        /// external resources are loaded, and rewrites the document as indented text for the
        /// monitor subscribers.
        /// </summary>
        private static UInt32 OnProtocolMonitorCallback(uint dwAction,
                                                        uint dwDataSize,
                                                        IntPtr pProtocolData)
        {
            #region TRACE

            TRACE.START("OnProtocolMonitorCallback",
                        "PhoneComm");

            #endregion

            /*
             * The following assumes that protocol messages are formatted as
             * IXMLDOMDocument2 derivates. This is not enforced programmatically
             * but is warranted by the following chain of data handling:
             * 1) CONA calls back to PhoneComm with dwDataSize corresponding to UTF16 
             *    length of data message
             * 2) LoadXML method of IXMLDOMDocument2 verifies length of xml content of
             *    complete message---otherwise and if left as default for C# UTF8
             *    translation, it would throw an xml parse exception.
             * 3) Setting encoding in xml declaration to UTF-16 would not make much sense
             *    due to the following:
             *    a) Any xml-document that has embedded non-ascii chars is decoded as UTF-16
             *       unless otherwise an encoding declaration that matches its encoding is
             *       given in the header. The documents here will have embedded UTF16 chars
             *       and are started with the xml header <message action="payload.request">
             *       That is we do not explicety set an encoding.
             *    b) UTF-16 in general is not save on non-windows networks
             *    c) UTF-16 in general is also not compatible with many Linux tools
             *    d) CONA protocol achives bidirectional compatibility with its devices
             *       by setting the Unicode flag when passing data in or out to or from the
             *       respective handle---unfortunately, gwing appropriate parameters to
             *       IXMLDOMDocument2::save and load for a handle is not possible.
             */
            Byte[] protocolDataBytes = new Byte[dwDataSize];
            Marshal.Copy(pProtocolData,
                         protocolDataBytes,
                         0,
                         protocolDataBytes.Length);
            // No encoding is passed to Load, so the XmlDocument detects it from the bytes
            // themselves.
            MemoryStream xmlHandle = new MemoryStream(protocolDataBytes);
            XmlDocument dom = new XmlDocument();
            dom.XmlResolver = null;
            dom.Load(xmlHandle);

            XmlWriter xmlWriter = null;
            StringBuilder sb = new StringBuilder();

            // Use a string writer to get a string representation
            // in the correct format on the message.
            XmlWriterSettings set = new XmlWriterSettings();
                // Her UTF-16 is really meaningless because no encoding is declared
                // in the document generated by XmlDocument.WriteTo (the formatting
                // mimics that assumption!)
            set.Encoding = Encoding.Unicode;
            set.Indent = true;
            try
            {
                // Writing goes into a StringBuilder; if writing fails, subscribers still receive
                // whatever text was produced before the failure.
                xmlWriter = XmlWriter.Create(sb, set);
                dom.WriteTo(xmlWriter);
                xmlWriter.Flush();
            }
            catch (Exception ex)
            {
                TRACE.LINE(ex.ToString(),
                           "PhoneComm");
            }
            finally
            {
                if (xmlWriter != null)
                {
                    xmlWriter.Close();
                }
            }

            // If any listeners are present, send them the message.
            if (s_ProtocolMonitorCallbacks != null)
            {
                // The numeric action is cast straight to MonitorAction with no range check.
                s_ProtocolMonitorCallbacks((MonitorAction)dwAction,
                                           sb.ToString());
            }

            #region TRACE

            TRACE.END("OnProtocolMonitorCallback",
                        "PhoneComm");

            #endregion

            return (uint)PCCSErrors.CONA_OK;
        }

        #endregion
    }
}
