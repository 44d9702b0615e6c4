using System;

namespace Connapi30
{
    public enum PCCSAPI : ulong
    {
        #region Constants

        /// <summary>
        /// 
        /// </summary>
        REGISTER = 0x00000010,

        /// <summary>
        /// 
        /// </summary>
        UNREGISTER = 0x00000020

        #endregion
    };
    public enum MonitorAction : ulong
    {
        REQUEST = 0x00000001,
        RESPONSE = 0x00000002
    };
    public enum PCCSMedia : ulong
    {
        #region Constants

        /// <summary>
        /// 
        /// </summary>
        API_MEDIA_ALL = 0x00000001,

        /// <summary>
        /// 
        /// </summary>
        API_MEDIA_IRDA = 0x00000002,

        /// <summary>
        /// 
        /// </summary>
        API_MEDIA_SERIAL = 0x00000004,

        /// <summary>
        /// 
        /// </summary>
        API_MEDIA_BLUETOOTH = 0x00000008,

        /// <summary>
        /// 
        /// </summary>
        API_MEDIA_USB = 0x00000010

        #endregion
    };
    public enum PCCSErrors : ulong
    {
        #region Ok
        CONA_OK = 0x00000000,
        CONA_OK_UPDATED_MEMORY_VALUES = 0x00000001,
        CONA_OK_UPDATED_MEMORY_AND_FILES = 0x00000002,
        CONA_OK_UPDATED = 0x00000004,

        #region Obsolete
        CONA_OK_BUT_USER_ACTION_NEEDED = 0x00000100,
        #endregion

        #endregion
        #region Wait
        CONA_WAIT_CONNECTION_IS_BUSY = 0x00000101,
        #endregion

        #region Error
        #region Common

        // Plug-in status fails:

        /// <summary>
        /// 0x80100000
        /// </summary>
        ECONA_INIT_FAILED = 0x80100000,

        /// <summary>
        /// 0x80100002
        /// </summary>        
        ECONA_INIT_FAILED_COM_INTERFACE = 0x80100002,
        
        /// <summary>
        /// 0x80100004
        /// </summary>        
        ECONA_NOT_INITIALIZED = 0x80100004,

        /// <summary>
        /// 0x80100005
        /// </summary>        
        ECONA_UNSUPPORTED_API_VERSION = 0x80100005,

        /// <summary>
        /// 0x80100006
        /// </summary>
        ECONA_NOT_SUPPORTED_MANUFACTURER = 0x80100006,

        // ECONA_INIT_FAILED   Base error code for plug-in initialization fails.

        // Plug-in function fails:

        /// <summary>
        /// 0x80100010
        /// </summary>
        ECONA_UNKNOWN_ERROR = 0x80100010,

        /// <summary>
        /// 0x80100011
        /// </summary>        
        ECONA_UNKNOWN_ERROR_DEVICE = 0x80100011,

        /// <summary>
        /// 0x80100012
        /// </summary>
        ECONA_INVALID_POINTER = 0x80100012,

        /// <summary>
        /// 0x80100013
        /// </summary>
        ECONA_INVALID_PARAMETER = 0x80100013,

        /// <summary>
        /// 0x80100014
        /// </summary>
        ECONA_INVALID_HANDLE = 0x80100014,

        /// <summary>
        /// 0x80100015
        /// </summary>
        ECONA_NOT_ENOUGH_MEMORY = 0x80100015,

        /// <summary>
        /// 0x80100016
        /// </summary>
        ECONA_WRONG_THREAD = 0x80100016,

        /// <summary>
        /// 0x80100017
        /// </summary>        
        ECONA_REGISTER_ALREADY_DONE = 0x80100017,

        // Function failures initiated by external events or by other API function:

        // Cancel:

        /// <summary>
        /// 0x80100020
        /// </summary>
        ECONA_CANCELLED = 0x80100020,

        /// <summary>
        /// 0x80100021
        /// </summary>       
        ECONA_NOTHING_TO_CANCEL = 0x80100021,

        /// <summary>
        /// 0x80100022
        /// </summary>
        ECONA_FAILED_TIMEOUT = 0x80100022,

        /// <summary>
        /// 0x80100023
        /// </summary>
        ECONA_NOT_SUPPORTED_DEVICE = 0x80100023,

        // Device manager error codes:

        /// <summary>
        /// 0x80100024
        /// </summary>
        ECONA_NOT_SUPPORTED_PC = 0x80100024,

        /// <summary>
        /// 0x80100025
        /// </summary>
        ECONA_NOT_FOUND = 0x80100025,

        // Plug-in installer error codes:

        /// <summary>
        /// 0x80100100
        /// </summary>
        ECONA_API_NOT_FOUND = 0x80100100,

        /// <summary>
        /// 0x80100101
        /// </summary>
        ECONA_API_FUNCTION_NOT_FOUND = 0x80100101,

        #endregion

        // Connect API device error codes:

        /// <summary>
        /// 0x80200000
        /// </summary>
        ECONA_DEVICE_NOT_FOUND = 0x80200000,

        /// <summary>
        /// 0x80200001
        /// </summary>
        ECONA_NO_CONNECTION_VIA_MEDIA = 0x80200001,

        /// <summary>
        /// 0x80200002
        /// </summary>
        ECONA_NO_CONNECTION_VIA_DEVID = 0x80200002,

        /// <summary>
        /// 0x80200003
        /// </summary>
        ECONA_INVALID_CONNECTION_TYPE = 0x80200003,

        /// <summary>
        /// 0x80200004
        /// </summary>       
        ECONA_NOT_SUPPORTED_CONNECTION_TYPE = 0x80200004,

        /// <summary>
        /// 0x80200005
        /// </summary>
        ECONA_CONNECTION_BUSY = 0x80200005,

        /// <summary>
        /// 0x80200006
        /// </summary>
        ECONA_CONNECTION_LOST = 0x80200006,

        /// <summary>
        /// 0x80200007
        /// </summary>
        ECONA_CONNECTION_REMOVED = 0x80200007,

        /// <summary>
        /// 0x80200008
        /// </summary>
        ECONA_CONNECTION_FAILED = 0x80200008,

        // Connection is not working (timeout waiting response):

        /// <summary>
        /// 0x80200009
        /// </summary>
        ECONA_SUSPEND = 0x80200009,

        /// <summary>
        /// 0x8020000A
        /// </summary>
        ECONA_NAME_ALREADY_EXISTS = 0x8020000A,


        /// <summary>
        /// 0x8020000B
        /// </summary>
        ECONA_MEDIA_IS_NOT_WORKING = 0x8020000B,

        /// <summary>
        /// 0x8020000C
        /// </summary>
        ECONA_CACHE_IS_NOT_AVAILABLE = 0x8020000C,

        /// <summary>
        /// 0x8020000D
        /// </summary>        
        ECONA_MEDIA_IS_NOT_ACTIVE = 0x8020000D,

        /// <summary>
        /// 0x8020000E
        /// </summary>
        ECONA_PORT_OPEN_FAILED = 0x8020000E,



        // Device Device Installer error codes:

        /// <summary>
        /// 0x80200100
        /// </summary>
        ECONA_DEVICE_PAIRING_FAILED = 0x80200100,

        /// <summary>
        /// 0x80200101
        /// </summary>        
        ECONA_DEVICE_PASSWORD_WRONG = 0x80200101,

        /// <summary>
        /// 0x80200102
        /// </summary>
        ECONA_DEVICE_PASSWORD_INVALID = 0x80200102,

        // Feature error codes:

        /// <summary>
        /// 0x80300000
        /// </summary>
        ECONA_ALL_LISTED = 0x80300000,


        // Device file system error codes:

        /// <summary>
        /// 0x80300001
        /// </summary>
        ECONA_MEMORY_FULL = 0x80300001,

        /// <summary>
        /// 0x80400001
        /// </summary>
        ECONA_FILE_NAME_INVALID = 0x80400001,

        /// <summary>
        /// 0x80400002
        /// </summary>
        ECONA_FILE_NAME_TOO_LONG = 0x80400002,

        /// <summary>
        /// 0x80400003
        /// </summary>
        ECONA_FILE_ALREADY_EXIST = 0x80400003,

        /// <summary>
        /// 0x80400004
        /// </summary>
        ECONA_FILE_NOT_FOUND = 0x80400004,

        /// <summary>
        /// 0x80400005
        /// </summary>
        ECONA_FILE_NO_PERMISSION = 0x80400005,

        /// <summary>
        /// 0x80400006
        /// </summary>
        ECONA_FILE_COPYRIGHT_PROTECTED = 0x80400006,

        /// <summary>
        /// 0x80400007
        /// </summary>
        ECONA_FILE_BUSY = 0x80400007,

        /// <summary>
        /// 0x80400008
        /// </summary>
        ECONA_FILE_TOO_BIG_DEVICE = 0x80400008,

        /// <summary>
        /// 0x80400009
        /// </summary>
        ECONA_FILE_TYPE_NOT_SUPPORTED = 0x80400009,

        /// <summary>
        /// 0x8040000A
        /// </summary>        
        ECONA_FILE_NO_PERMISSION_ON_PC = 0x8040000A,

        /// <summary>
        /// 0x8040000B
        /// </summary>
        ECONA_FILE_EXIST = 0x8040000B,

        /// <summary>
        /// 0x8040000C
        /// </summary>
        ECONA_FILE_CONTENT_NOT_FOUND = 0x8040000C,

        /// <summary>
        /// 0x8040000D
        /// </summary>
        ECONA_FILE_OLD_FORMAT = 0x8040000D,

        /// <summary>
        /// 0x8040000E
        /// </summary>
        ECONA_FILE_INVALID_DATA = 0x8040000E,

        /// <summary>
        /// 0x80500000
        /// </summary>
        ECONA_INVALID_DATA_DEVICE = 0x80500000,

        /// <summary>
        /// 0x80500001
        /// </summary>
        ECONA_CURRENT_FOLDER_NOT_FOUND = 0x80500001,

        /// <summary>
        /// 0x80500002
        /// </summary>
        ECONA_FOLDER_PATH_TOO_LONG = 0x80500002,

        /// <summary>
        /// 0x80500003
        /// </summary>
        ECONA_FOLDER_NAME_INVALID = 0x80500003,

        /// <summary>
        /// 0x80500004
        /// </summary>
        ECONA_FOLDER_ALREADY_EXIST = 0x80500004,

        /// <summary>
        /// 0x80500005
        /// </summary>
        ECONA_FOLDER_NOT_FOUND = 0x80500005,

        /// <summary>
        /// 0x80500006
        /// </summary>
        ECONA_FOLDER_NO_PERMISSION = 0x80500006,

        /// <summary>
        /// 0x80500007
        /// </summary>
        ECONA_FOLDER_NOT_EMPTY = 0x80500007,

        /// <summary>
        /// 0x80500008
        /// </summary>
        ECONA_FOLDER_NO_PERMISSION_ON_PC = 0x80500008,

        // 3rd party Internet applications:
        ECONA_DEVICE_INSTALLER_BUSY = 0x80600000,

        // Connect managed Import/Export:
        ECONA_UI_NOT_IDLE_DEVICE = 0x80700000,
        ECONA_SYNC_CLIENT_BUSY_DEVICE = 0x80700001,
        ECONA_UNAUTHORIZED_DEVICE = 0x80700002,
        ECONA_DATABASE_LOCKED_DEVICE = 0x80700003,
        ECONA_SETTINGS_NOT_OK_DEVICE = 0x80700004,

        // Versit (vCal and vCard) read/write functions:
        ECONA_VERSIT_INVALID_PARAM = 0x80800001,
        ECONA_VERSIT_UNKNOWN_TYPE = 0x80800002,
        ECONA_VERSIT_INVALID_VERSIT_OBJECT = 0x80800003,
        #endregion Error
    };
    public enum FileOperationNtf : ulong
    {
        CONARefreshDeviceMemoryValuesNtf = 0x00000001, // Device file system function.
        CONASetCurrentFolderNtf = 0x00000002,  // ECONA_SET_CURRENT_FOLDER
        CONAFindBeginNtf = 0x00000004,         // ECONA_FIND_BEGIN
        CONACreateFolderNtf = 0x00000008,      // ECONA_CREATE_FOLDER
        CONADeleteFolderNtf = 0x00000010,      // ECONA_DELETE_FOLDER
        CONARenameFolderNtf = 0x00000020,      // ECONA_RENAME_FOLDER
        CONAGetFileInfoNtf = 0x00000040,       // ECONA_GET_FILE_INFO
        CONADeleteFileNtf = 0x00000080,        // ECONA_DELETE_FILE
        CONAMoveFileNtf = 0x00000100,          // ECONA_MOVE_FILE
        CONACopyFileNtf = 0x00000200,          // ECONA_COPY_FILE
        CONARenameFileNtf = 0x00000400,        // ECONA_RENAME_FILE
        CONAReadFileNtf = 0x00000800,          // ECONA_READ_FILE
        CONAWriteFileNtf = 0x00001000,         // ECONA_WRITE_FILE  
        CONAConnectionLostNtf = 0x00002000,    // ECONA_CONNECTION_LOST
        CONAInstallApplicationNtf = 0x00004000,// ECONA_INSTALL_APPLICATION
        CONAConvertFileNtf = 0x00008000,	   // ECONA_CONVERT_FILE
        CONAGetFolderInfoNtf = 0x00010000  // (ECONA_GET_FOLDER_INFO)

    };


    /// <summary>
    /// copy and move options
    /// </summary>
    [Flags]
    public enum CONACopyOptions : ulong
    {
        CONA_DIRECT_PHONE_TO_PC = 0x00000002,
        CONA_DIRECT_PC_TO_PHONE = 0x00000004,
        CONA_DIRECT_PHONE_TO_PHONE = 0x00000008,
        CONA_OVERWRITE = 0x00000010,
        CONA_RENAME = 0x00000020,
        CONA_TRANSFER_ALL = 0x00000040
    }



    /// <summary>
    /// set and clear connection callback events
    /// </summary>
    public enum DeviceEvent : ulong
    {
        #region Constants

        /// <summary>
        /// 
        /// </summary>
        LIST_UPDATED = 0x00000000,

        /// <summary>
        /// 
        /// </summary>
        ADDED = 0x00000001,

        /// <summary>
        /// 
        /// </summary>
        REMOVED = 0x00000002,

        /// <summary>
        /// 
        /// </summary>
        UPDATED = 0x00000004

        #endregion
    }

    /// <summary>
    /// set and clear device info callback events
    /// </summary>
    public enum DeviceInfo : ulong
    {
        #region Constants

        /// <summary>
        /// 
        /// </summary>
        CONNECTION_ADDED = 0x00000001,

        /// <summary>
        /// 
        /// </summary>
        CONNECTION_REMOVED = 0x00000002,

        /// <summary>
        /// 
        /// </summary>
        DEVICE_RENAMED = 0x00000004

        #endregion
    }

    /// <summary>
    /// install options
    /// </summary>
    public enum ApplicationInstallOptions : ulong
    {
        CONA_DEFAULT_FOLDER = 0x00010000,
        CONA_INFORM_IF_USER_ACTION_NEEDED = 0x00020000,
        CONA_WAIT_THAT_USER_ACTION_IS_DONE = 0x00040000,
    }
    public enum ApplicationType : ulong
    {
        CONA_APPLICATION_TYPE_SIS = 0x00000001,
        CONA_APPLICATION_TYPE_JAVA = 0x00000002,
        CONA_APPLICATION_TYPE_THEMES = 0x00000004
    };

}
