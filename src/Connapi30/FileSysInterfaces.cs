using System;
using System.Runtime.InteropServices;

namespace Connapi30
{
  #region Delegates

  /// <summary>
  /// 
  /// </summary>
  public delegate uint CONA30FileSys_FileEnumerationCallback(
                                                    IntPtr pFolderInfo,
                                                    [MarshalAs(UnmanagedType.LPWStr)]
                                                    string pstrLocationPath);

  /// <summary>
  /// 
  /// </summary>
  public delegate uint CONA30FileSys_NotifyCallback(
                                      uint dwFSFunction,
                                      uint dwState,
                                      uint dwTransferredBytes,
                                      uint dwAllBytes);

  /// <summary>
  /// 
  /// </summary>
  public delegate uint CONA30FileSys_ProtocolMonitorCallback(
                                               uint dwAction,
                                               uint dwDataSize,
                                               IntPtr pProtocolData);

  #endregion



  public interface ICONA30FileSys
  {
    #region Methods

    /// <summary>
    /// 
    /// </summary>
    /// <returns></returns>
    [PreserveSig()]
    uint Initialize();

    /// <summary>
    /// 
    /// </summary>
    /// <returns></returns>
    [PreserveSig()]
    uint Terminate();

    /// <summary>
    /// 
    /// </summary>
    /// <returns></returns>
    [PreserveSig()]
    uint GetAPIVersion();

    /// <summary>
    /// 
    /// </summary>
    /// <param name="pstrSerialNumber"></param>
    /// <param name="pMedia"></param>
    /// <param name="phFSHandle"></param>
    /// <param name="pDeviceID"></param>
    /// <returns></returns>
    [PreserveSig()]
    unsafe uint OpenFS([MarshalAs(UnmanagedType.LPWStr)]
                       string pstrSerialNumber,
                       uint* pMedia,
                       IntPtr* phFSHandle,
                       uint* pDeviceID);

    /// <summary>
    /// 
    /// </summary>
    /// <param name="phFSHandle"></param>
    /// <returns></returns>
    [PreserveSig()]
    unsafe uint CloseFS(IntPtr* phFSHandle);

    /// <summary>
    /// 
    /// </summary>
    /// <param name="hFSHandle"></param>
    /// <param name="pFileInfo"></param>
    /// <param name="ppFileData"></param>
    /// <param name="limitedReadSize"></param>
    /// <param name="pstrTargetPath"></param>
    /// <returns></returns>
    [PreserveSig()]
    unsafe uint ReadFile(IntPtr hFSHandle,
                         IntPtr pFileInfo,
                         IntPtr* ppFileData,
                         uint limitedReadSize,
                         string pstrTargetPath);

    /// <summary>
    /// 
    /// </summary>
    /// <param name="pFileInfo"></param>
    /// <returns></returns>
    [PreserveSig()]
    uint FreeFileInfo(IntPtr pFileInfo);

    /// <summary>
    /// 
    /// </summary>
    /// <param name="dataSize"></param>
    /// <returns></returns>
    [PreserveSig()]
    IntPtr AllocFileDataMemory(uint dataSize);

    /// <summary>
    /// 
    /// </summary>
    /// <param name="pFileData"></param>
    /// <returns></returns>
    [PreserveSig()]
    uint FreeFileDataMemory(IntPtr pFileData);

    /// <summary>
    /// 
    /// </summary>
    /// <param name="hFSHandle"></param>
    /// <param name="dwState"></param>
    /// <param name="pNotify"></param>
    /// <returns></returns>
    [PreserveSig()]
    uint RegisterNotifyCallback(
                          IntPtr hFSHandle,
                          uint dwState,
                          CONA30FileSys_NotifyCallback pNotify);

    /// <summary>
    /// 
    /// </summary>
    /// <param name="dwState"></param>
    /// <param name="pMonitor"></param>
    /// <returns></returns>
    [PreserveSig()]
    uint RegisterProtocolMonitor(
                             uint dwState,
                             CONA30FileSys_ProtocolMonitorCallback pMonitor);

    /// <summary>
    /// 
    /// </summary>
    /// <param name="hFSHandle"></param>
    /// <param name="pstrFolderName"></param>
    /// <param name="pstrTargetPath"></param>
    /// <param name="enumCallback"></param>
    /// <returns></returns>
    [PreserveSig()]
    uint EnumerateFiles(
               IntPtr hFSHandle,
               [MarshalAs(UnmanagedType.LPWStr)]
               string pstrFolderName,
               [MarshalAs(UnmanagedType.LPWStr)]
               string pstrTargetPath,
               CONA30FileSys_FileEnumerationCallback enumCallback);


    /// <summary>
    /// 
    /// </summary>
    /// <param name="hFSHandle"></param>
    /// <param name="dwOptions"></param>
    /// <param name="pstrFileName"></param>
    /// <param name="pstrSourcePath"></param>
    /// <param name="pstrTargetPath"></param>
    /// <returns></returns>
    [PreserveSig()]
    uint CopyFile(
             IntPtr hFSHandle,
             uint dwOptions,
             [MarshalAs(UnmanagedType.LPWStr)]
             string pstrFileName,
             [MarshalAs(UnmanagedType.LPWStr)]
             string pstrSourcePath,
             [MarshalAs(UnmanagedType.LPWStr)]
             string pstrTargetPath);

    /// <summary>
    /// 
    /// </summary>
    /// <param name="hFSHandle"></param>
    /// <param name="dwOptions"></param>
    /// <param name="pstrFileName"></param>
    /// <param name="pstrSourcePath"></param>
    /// <param name="pstrTargetPath"></param>
    /// <returns></returns>
    [PreserveSig()]
    uint MoveFile(IntPtr hFSHandle,
                  uint dwOptions,
                  [MarshalAs(UnmanagedType.LPWStr)]
                    string pstrFileName,
                  [MarshalAs(UnmanagedType.LPWStr)]
                    string pstrSourcePath,
                  [MarshalAs(UnmanagedType.LPWStr)]
                    string pstrTargetPath);

    /// <summary>
    /// 
    /// </summary>
    /// <param name="hFSHandle"></param>
    /// <param name="pstrFileName"></param>
    /// <param name="pstrTargetPath"></param>
    /// <returns></returns>
    [PreserveSig()]
    uint DeleteFile(
               IntPtr hFSHandle,
               [MarshalAs(UnmanagedType.LPWStr)]
                   string pstrFileName,
               [MarshalAs(UnmanagedType.LPWStr)]
                   string pstrTargetPath);

    /// <summary>
    /// 
    /// </summary>
    /// <param name="hFSHandle"></param>
    /// <param name="pstrFolderName"></param>
    /// <param name="pstrTargetPath"></param>
    /// <returns></returns>
    [PreserveSig()]
    uint CreateFolder(
              IntPtr hFSHandle,
              [MarshalAs(UnmanagedType.LPWStr)]
              string pstrFolderName,
              [MarshalAs(UnmanagedType.LPWStr)]
              string pstrTargetPath);

    /// <summary>
    /// 
    /// </summary>
    /// <param name="hFSHandle"></param>
    /// <param name="dwApplicationType"></param>
    /// <param name="pApplicationStruct"></param>
    /// <param name="dwOptions"></param>
    /// <param name="pstrSourcePath"></param>
    /// <param name="pstrTargetPath"></param>
    /// <returns></returns>
    [PreserveSig()]
    uint InstallApplication(IntPtr hFSHandle,
                            uint dwApplicationType,
                            IntPtr pApplicationStruct,
                            uint dwOptions,
                            [MarshalAs(UnmanagedType.LPWStr)]
                                string pstrSourcePath,
                            [MarshalAs(UnmanagedType.LPWStr)]
                                string pstrTargetPath);

    #endregion
  }
}
