using System;
using System.Runtime.InteropServices;

namespace Connapi30
{
  /// <summary>
  /// 
  /// </summary>
  public delegate uint CONA30DeviceMgmt_DeviceCallback(uint dwStatus,
                                                       [MarshalAs(UnmanagedType.LPWStr)] 
                                                       string pstrSN);

  public interface ICONA30DeviceMgmt
  {
    #region Methods

    /// <summary>
    /// 
    /// </summary>
    /// <returns></returns>
    [PreserveSig]
    uint Initialize();

    /// <summary>
    /// 
    /// </summary>
    /// <returns></returns>
    [PreserveSig]
    uint Terminate();

    /// <summary>
    /// 
    /// </summary>
    /// <returns></returns>
    [PreserveSig]
    uint GetAPIVersion();

    /// <summary>
    /// 
    /// </summary>
    /// <param name="phDM"></param>
    /// <returns></returns>
    [PreserveSig()]
    unsafe uint OpenDM(IntPtr* phDM);

    /// <summary>
    /// 
    /// </summary>
    /// <param name="phDM"></param>
    /// <returns></returns>
    [PreserveSig()]
    unsafe uint CloseDM(IntPtr* phDM);

    /// <summary>
    /// 
    /// </summary>
    /// <param name="hDM"></param>
    /// <param name="pCount"></param>
    /// <returns></returns>
    [PreserveSig()]
    unsafe uint GetDeviceCount(IntPtr hDM, int* pCount);

    /// <summary>
    /// 
    /// </summary>
    /// <param name="hDM"></param>
    /// <param name="pCount"></param>
    /// <param name="pDevices"></param>
    /// <returns></returns>
    [PreserveSig()]
    unsafe uint GetDevices(IntPtr hDM, int* pCount, IntPtr pDevices);

    /// <summary>
    /// 
    /// </summary>
    /// <param name="count"></param>
    /// <param name="pDevices"></param>
    /// <returns></returns>
    [PreserveSig()]
    uint FreeDeviceStructure(int count, IntPtr pDevices);

    /// <summary>
    /// 
    /// </summary>
    /// <param name="hDM"></param>
    /// <param name="forFutureUse"></param>
    /// <returns></returns>
    [PreserveSig()]
    uint RefreshDeviceList(IntPtr hDM, int forFutureUse);

    /// <summary>
    /// 
    /// </summary>
    /// <param name="hDM"></param>
    /// <param name="state"></param>
    /// <param name="pNotify"></param>
    /// <returns></returns>
    [PreserveSig()]
    uint RegisterNotifyCallback(IntPtr hDM,
                                   uint state,
                                   CONA30DeviceMgmt_DeviceCallback pNotify);

    /// <summary>
    /// 
    /// </summary>
    /// <param name="dwStatus"></param>
    /// <returns></returns>
    [PreserveSig()]
    uint GetCallbackStatus(uint dwStatus);

    /// <summary>
    /// 
    /// </summary>
    /// <param name="dwStatus"></param>
    /// <returns></returns>
    [PreserveSig()]
    uint GetInfo(uint dwStatus);

    /// <summary>
    /// 
    /// </summary>
    /// <param name="dwStatus"></param>
    /// <returns></returns>
    [PreserveSig()]
    uint GetInfoData(uint dwStatus);

    /// <summary>
    /// 
    /// </summary>
    /// <param name="hDM"></param>
    /// <param name="strSerialNumber"></param>
    /// <param name="pDevice"></param>
    /// <returns></returns>
    [PreserveSig()]
    uint GetDevice(IntPtr hDM,
                   [MarshalAs(UnmanagedType.LPWStr)]
                   string strSerialNumber,
                   IntPtr pDevice);

    /// <summary>
    /// 
    /// </summary>
    /// <param name="hDM"></param>
    /// <param name="strSerialNumber"></param>
    /// <param name="strNewFriendlyName"></param>
    /// <returns></returns>
    [PreserveSig()]
    uint RenameFriendlyName(IntPtr hDM,
                            [MarshalAs(UnmanagedType.LPWStr)]
                            string strSerialNumber,
                            [MarshalAs(UnmanagedType.LPWStr)]
                            string strNewFriendlyName);

    #endregion
  }
}
