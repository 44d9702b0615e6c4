/*
 * Runs one queued command against the PhoneComm it was built with. A switch on the command number
 * reads or changes the device list or the active device, and writes results back into the command
 * item's Object, Object2 or ErrorCode. Known exceptions become matching error codes, and most
 * handlers clear Object. A client that stops responding also queues a follow-up popup or
 * disconnect command. Finally the item is fired as executed and put back on the engine's queue as
 * the response.
 */
using System;
using System.Collections.Generic;
using Aldavo.Common.Queueing;
using Aldavo.Common.DataTypes;
using Aldavo.Common.DataTypes.Preminet20;
using Aldavo.Common.Localization;
using devtools;
using Aldavo.Common;
using Aldavo.PhoneComm.Device;
using Aldavo.PhoneComm.Device.catalogs;
using System.Threading;
using Common;
using Connapi30;


namespace Aldavo.PhoneComm
{
	public class PhoneCommMessageHandler : IQueueMessageHandler
	{
		/// <summary>
		/// Supplies the devices, active device and engine queue for every command; set once by the
		/// constructor.
		/// </summary>
		private PhoneComm m_phoneComm;

		public PhoneCommMessageHandler(PhoneComm phc)
		{
			m_phoneComm = phc;
		}

		/// <summary>
		/// Errors come back through cmdItem.ErrorCode rather than as thrown exceptions, since the
		/// catches below cover every exception type.
		/// </summary>
		public void HandleQueueMessage(CommandItem cmdItem)
		{
			TRACE.START(this);
			TRACE.LINE(cmdItem.CommandNumber.ToString());
			bool skipResponse = false;


			try
			{
				switch (cmdItem.CommandNumber)
				{
					// Sets ReadyToOperate before syncing the connected devices; no result object
					// is set.
					case ECommandNumber.PCCStart:
						m_phoneComm.ReadyToOperate = true;
						m_phoneComm.SyncAllConnected();
						break;

					// Object must hold the port name as a string; any other type throws
					// InvalidCastException, which the general catch reports as Unknown.
					case ECommandNumber.InsertDevice:
						String portUsed = (string)cmdItem.Object;
						m_phoneComm.CreateDevice(portUsed);
						break;

					case ECommandNumber.GetDevices:
						cmdItem.Object = m_phoneComm.Devices;
						break;

					case ECommandNumber.RemoveDevice:
						m_phoneComm.RemoveDevice((IDevice)cmdItem.Object);
						cmdItem.Object = cmdItem.Object;
						break;

					case ECommandNumber.GetActiveDevice:
						// With no active device, a null device is returned
						if (m_phoneComm.ActiveDevice != null && ((IDevice)m_phoneComm.ActiveDevice).IsCatalogsCompatible)
						{
							//make sure all properties are initialized...
							_ = m_phoneComm.ActiveDevice.NetworkInfo;
							_ = m_phoneComm.ActiveDevice.ClientInfo;
							// Only DeviceInfo is guarded, so an offline device is still returned.
							// An offline error from the two reads above instead reaches the outer
							// handler, which nulls Object.
							try
							{
								_ = m_phoneComm.ActiveDevice.DeviceInfo;
							}
							catch (OperationInvalidInOfflineException)
							{
							}
						}
						// Set even when the active device is null or not catalogs-compatible; in
						// those cases no properties were read.
						cmdItem.Object = m_phoneComm.ActiveDevice;
						break;

					case ECommandNumber.SetActiveDevice:
						// Object carries the device and Object2 is passed through; a non-None
						// result skips the property reads below.
						cmdItem.ErrorCode = m_phoneComm.SetActiveDevice((IDevice)cmdItem.Object, cmdItem.Object2);
						if (cmdItem.ErrorCode != AldavoError.None)
							break;

						//make sure all properties are initialized...
						_ = m_phoneComm.ActiveDevice.NetworkInfo;
						_ = m_phoneComm.ActiveDevice.ClientInfo;
						// If DeviceInfo throws, MemoryInfo is not read either, and ErrorCode stays
						// None.
						try
						{
							_ = m_phoneComm.ActiveDevice.DeviceInfo;
							_ = m_phoneComm.ActiveDevice.MemoryInfo;
						}
						catch (OperationInvalidInOfflineException) { }
						break;

					case ECommandNumber.QueryMobileClientInfoForActiveDevice:
						// The null check before each active-device command lets the
						// DeviceNotFoundException handler report DeviceNotExists. Without it, a
						// NullReferenceException would fall to the general handler as Unknown.
						if (m_phoneComm.ActiveDevice == null)
							throw new DeviceNotFoundException();

						cmdItem.Object = m_phoneComm.ActiveDevice.ClientInfo;
						break;

					case ECommandNumber.QueryDeviceInfoForActiveDevice:
						if (m_phoneComm.ActiveDevice == null)
							throw new DeviceNotFoundException();

						cmdItem.Object = m_phoneComm.ActiveDevice.DeviceInfo;
						break;

					case ECommandNumber.QueryDeviceModelForActiveDevice:
						if (m_phoneComm.ActiveDevice == null)
							throw new DeviceNotFoundException();

						cmdItem.Object = m_phoneComm.ActiveDevice.DeviceModel;
						break;

					case ECommandNumber.QueryDeviceVersionInfoForActiveDevice:
						if (m_phoneComm.ActiveDevice == null)
							throw new DeviceNotFoundException();

						cmdItem.Object = m_phoneComm.ActiveDevice.VersionInfo;
						break;

					case ECommandNumber.QueryNetworkInfoForActiveDevice:
						if (m_phoneComm.ActiveDevice == null)
							throw new DeviceNotFoundException();

						cmdItem.Object = m_phoneComm.ActiveDevice.NetworkInfo;
						break;

					case ECommandNumber.ShutDown:
						m_phoneComm.ShutDown();
						break;

					case ECommandNumber.FileList:
						if (m_phoneComm.ActiveDevice == null)
							throw new DeviceNotFoundException();

						// Keeps the requested path array in Object2 before Object is overwritten
						// with the result, so the response carries both.
						cmdItem.Object2 = (string[])cmdItem.Object;
						cmdItem.Object = m_phoneComm.ActiveDevice.FileList((String[])cmdItem.Object);
						break;

					case ECommandNumber.TransferFiles:
						if (m_phoneComm.ActiveDevice == null)
							throw new DeviceNotFoundException();

						PCCSErrors result = m_phoneComm.ActiveDevice.TransferFiles((List<BaseFileTransferInfo>)cmdItem.Object);
						// note: can't change cmdItem.Object
						// because BeginInvoke calls FireCommandExecutedEvent() AFTER
						// cmdItem.CommandCompleted() has fired.
						// We could fix the BeginInvoke call, but the code would still
						// have some problems, such as eg the user could kill the queue
						// between us firing the event late and the completion event.

						cmdItem.Object = cmdItem.Object; //raise event back to OfflineSync
						// Any result other than CONA_OK maps to OperationFailed; Object keeps the
						// transfer list either way.
						if (PCCSErrors.CONA_OK != result)
							cmdItem.ErrorCode = AldavoError.OperationFailed;
						break;

					case ECommandNumber.QueryDeviceMemoryForActiveDevice:
						if (m_phoneComm.ActiveDevice == null)
							throw new DeviceNotFoundException();

						cmdItem.Object = m_phoneComm.ActiveDevice.MemoryInfo;
						break;

					case ECommandNumber.DeleteApp:
						if (m_phoneComm.ActiveDevice == null)
							throw new DeviceNotFoundException();

						cmdItem.Object = m_phoneComm.ActiveDevice.UninstallApplication((List<ApplicationInfo>)cmdItem.Object);
						// The first application still not uninstalled sets OperationFailed and
						// stops the scan. An empty list leaves ErrorCode unchanged.
						foreach (ApplicationInfo appInfo in (List<ApplicationInfo>)cmdItem.Object)
						{
							if (!appInfo.Uninstalled)
							{
								cmdItem.ErrorCode = AldavoError.OperationFailed;
								break;
							}
						}
						break;

					case ECommandNumber.ClientPaths:
						if (m_phoneComm.ActiveDevice == null)
							throw new DeviceNotFoundException();

						cmdItem.Object = m_phoneComm.ActiveDevice.DevicePaths();
						break;

					case ECommandNumber.DeleteFiles:
						if (m_phoneComm.ActiveDevice == null)
							throw new DeviceNotFoundException();

						cmdItem.Object = m_phoneComm.ActiveDevice.DeleteFiles((List<DeleteFileInfo>)cmdItem.Object);
						// Same rule as DeleteApp: the first file with Deleted false gives
						// OperationFailed.
						foreach (DeleteFileInfo fileInfo in (List<DeleteFileInfo>)cmdItem.Object)
						{
							if (!fileInfo.Deleted)
							{
								cmdItem.ErrorCode = AldavoError.OperationFailed;
								break;
							}
						}
						break;

					case ECommandNumber.GetInstalledApplications:
						if (m_phoneComm.ActiveDevice == null)
							throw new DeviceNotFoundException();

						cmdItem.Object = m_phoneComm.ActiveDevice.ListApplications();
						break;

					case ECommandNumber.SendSMS:
						if (m_phoneComm.ActiveDevice == null)
							throw new DeviceNotFoundException();

						Dictionary<string, SMSDetail> smsMsges = (Dictionary<string, SMSDetail>)cmdItem.Object;

						// Dictionary keys are ignored. Messages go out in enumeration order, and
						// the first nonzero return stops the loop, so later messages are not sent
						// while earlier ones already were.
						foreach (KeyValuePair<string, SMSDetail> kvp in smsMsges)
						{
							if (m_phoneComm.ActiveDevice.SendSMS(kvp.Value.Address, kvp.Value.Message) != 0)
							{
								cmdItem.ErrorCode = AldavoError.CellPhoneWriteError;
								break;
							}
						}
						break;

					case ECommandNumber.DownloadDRM:
						if (m_phoneComm.ActiveDevice == null)
							throw new DeviceNotFoundException();

						// Object and Object2 are both strings; any nonzero return is a failure.
						if (0 != m_phoneComm.ActiveDevice.DownloadDRM((string)cmdItem.Object, (string)cmdItem.Object2))
							cmdItem.ErrorCode = AldavoError.CellPhoneWriteError;
						break;

					case ECommandNumber.SetWallpaper:
						if (m_phoneComm.ActiveDevice == null)
							throw new DeviceNotFoundException();

						// SetWallpaper, SetRingtone and SetTheme all treat a nonzero return as
						// failure and report OperationFailed.
						if (0 != m_phoneComm.ActiveDevice.SetWallpaper((string)cmdItem.Object))
							cmdItem.ErrorCode = AldavoError.OperationFailed;
						break;

					case ECommandNumber.SetRingtone:
						if (m_phoneComm.ActiveDevice == null)
							throw new DeviceNotFoundException();

						if (0 != m_phoneComm.ActiveDevice.SetRingtone((string)cmdItem.Object))
							cmdItem.ErrorCode = AldavoError.OperationFailed;
						break;

					case ECommandNumber.SetTheme:
						if (m_phoneComm.ActiveDevice == null)
							throw new DeviceNotFoundException();

						if (0 != m_phoneComm.ActiveDevice.SetTheme((string)cmdItem.Object))
							cmdItem.ErrorCode = AldavoError.OperationFailed;
						break;

					case ECommandNumber.SetFriendlyName:
						if (m_phoneComm.ActiveDevice == null)
							throw new DeviceNotFoundException();

						// Unlike the cases above, a failure here is thrown. The PCCSErrorException
						// handler then sets OperationFailed and also clears Object.
						PCCSErrors err = m_phoneComm.ActiveDevice.SetFriendlyName((string)cmdItem.Object);
						if (PCCSErrors.CONA_OK != err)
							throw new PCCSErrorException(err);

						break;

					// Both purchase-history commands act on the device in Object, not on
					// ActiveDevice, and have no null check. A null device ends in the general
					// handler as Unknown.
					case ECommandNumber.GetPurchaseHistoryFromDevice:
						((IDevice)cmdItem.Object).GetPurchaseHistoryFromDevice((string)cmdItem.Object2);
						break;

					case ECommandNumber.SetPurchaseHistoryToDevice:
						((IDevice)cmdItem.Object).SetPurchaseHistoryToDevice((string)cmdItem.Object2);
						break;

					case ECommandNumber.SyncDevice:
						IDevice activeDevice = (IDevice)cmdItem.Object;
						m_phoneComm.SyncDevice(activeDevice);
						break;

					// Unknown command numbers throw NotImplementedException, which the handler
					// below reports as OperationNotSupported.
					default:
						TRACE.LINE("NOT IMPLEMENTED: " + cmdItem.CommandNumber.ToString());
						throw new NotImplementedException();
				}
			}
			catch (DeviceNotCatalogsCompatibleException)
			{
				// Each of these handlers clears Object, so no partial result travels back with the
				// error code.
				TRACE.LINE("Incompatible device!");
				cmdItem.ErrorCode = AldavoError.DeviceIncompatible;
				cmdItem.Object = null;
			}
			catch (DeviceNotFoundException)
			{
				TRACE.LINE("Non-existent device!");
				cmdItem.ErrorCode = AldavoError.DeviceNotExists;
				cmdItem.Object = null;
			}
			catch (ConnectionLost) //mobile client becomes unavailable.
			{
				TRACE.LINE("Connection lost!");
				cmdItem.ErrorCode = AldavoError.ConnectionLost;
				cmdItem.Object = null;
			}
			catch (OperationInvalidInOfflineException)
			{
				TRACE.LINE("Operation on not connected device!");
				cmdItem.ErrorCode = AldavoError.DeviceNotConnected;
				cmdItem.Object = null;
			}
			catch (NotImplementedException)
			{
				TRACE.LINE("Operation not yet implemented!");
				cmdItem.ErrorCode = AldavoError.OperationNotSupported;
				cmdItem.Object = null;
			}
			catch (UnsupportedRequestException)
			{
				TRACE.LINE("RequestUnsupported received!");
				cmdItem.ErrorCode = AldavoError.UnsupportedRequest;
				cmdItem.Object = null;
			}
			catch (PCCSErrorException ex)
			{
				TRACE.LINE("PCCSError occurred!" + ex.ToString());
				cmdItem.ErrorCode = AldavoError.OperationFailed;
				cmdItem.Object = null;
			}
			catch (ThreadAbortException)
			{
				//cmdItem processor thread was killed.
			}
			catch (MobileClientNotRespondingException)
			{
				// Object is left as it was, unlike the other handlers. Whether the client answers
				// again decides between a popup and a disconnect.
				cmdItem.ErrorCode = AldavoError.OperationFailed;


				// The client answers again, so only this command failed: a localized
				// general-failure popup is queued for the file-transfer forum.
				if (m_phoneComm.ActiveDevice.IsMobileClientResponding())
				{
					CommandItem newCmdItem = new CommandItem(ECommandNumber.UpdatePopupNotification);
					NotificationMessage notificationMsg = new NotificationMessage();

					notificationMsg.NotificationForum = NotificationForum.FileTransfer;
					notificationMsg.RequestLocalizedString = true;
					notificationMsg.Description = "ErrorMsg.Failed.General";

					newCmdItem.Object = notificationMsg;
					m_phoneComm.Engine.EnqueueCommand(newCmdItem);
				}
				else
				{
					// The client is gone. The device is marked invalid and a DeviceDisconnected
					// command is queued, carrying the device in Object and true in Object2.
					m_phoneComm.ActiveDevice.DeviceValidity = EDeviceValidity.Invalid;
					CommandItem newCmdItem = new CommandItem(ECommandNumber.DeviceDisconnected);
					newCmdItem.Object = m_phoneComm.ActiveDevice;
					newCmdItem.Object2 = true;
					m_phoneComm.Engine.EnqueueCommand(newCmdItem);
				}
			}
			catch (Exception ex)
			{
				// Any exception not matched above is traced in full and reported as Unknown.
				TRACE.LINE(ex.ToString());
				cmdItem.ErrorCode = AldavoError.Unknown;
				cmdItem.Object = null;
			}

			try
			{
				if (!skipResponse)
				{
					// send the response
					cmdItem.FireCommandExecutedEvent(null);		//this throws exception when calle from async event.

					// Enqueueing comes after the event. If FireCommandExecutedEvent throws, the
					// catch below skips it, and the item is not queued again.
					m_phoneComm.Engine.EnqueueCommand(cmdItem);
				}
			}
			catch (Exception)
			{
				// A failed response is only traced; the method still returns normally.
				TRACE.LINE("XYZ: Attempting to queue response! " + cmdItem.CommandNumber.ToString());
			}

			TRACE.END(this);
		}
	} // class
}
