' Carries an application error code with a message, and converts between exceptions and the wire
' structure TransDef.errorRX. A code is found inside ordinary exception messages as a five-digit
' number in square brackets: findErrorCode searches a message, then its inner exceptions, and
' getEx, CanBeConvertedToEvacException and createEvacException all build on it. toErrorRX and the
' errorRX constructor are the sending and receiving halves, with SerDes handling the text.
' ToString and Message report the code's enum name in upper case rather than the message text.
Imports System.Text.RegularExpressions

Public Class EVACException
    Inherits System.ApplicationException

#Region "ErrorCodes"
    ''' <summary>
    ''' Values are explicit and five digits wide, which is what findErrorCode's pattern expects.
    ''' Renumbering a member changes which bracketed number maps to it, and a value outside 10000 to
    ''' 99999 could never be found in a message.
    ''' </summary>
    Public Enum eErrorCode
        ''' <summary>
        ''' Zero is the value findErrorCode returns when no code is found, and createEvacException
        ''' turns it into Internal_error.
        ''' </summary>
        Unset = 0
        Event_already_activated = 10001
        Scan_inbetween_please_repeat = 10004
        Cannot_delete_active_event = 10006
        Local_event_not_found = 10009
        Ticketsystem_not_found = 10010
        User_not_found = 10011
        DomainTicketsystemLink_not_found = 10012
        No_Terminal_Found_For_Update = 10013
        Areachange_not_found = 10014
        Event_not_found = 10019
        Area_not_found = 10020
        Barcode_already_exists_in_other_event = 10021
        ScanException_not_found = 10022
        CancellationReasonMapping_not_Found = 10023
        AutoScanSchedule_not_Found = 10024
        AutoReport_not_Found = 10025
        TerminalConfig_not_Found = 10026
        Pending_Scan_not_Found = 10027
        UserRole_not_found = 10028
        Media_not_found = 10029
        Event_Used_As_UpgradeEvent = 10030
        BlockList_not_found = 10031
        GreenPassPublicKey_not_found = 10032

        Common_DB_error = 11000
        DB_connection_failed = 11001
        Too_many_DB_connections = 11002
        DB_initilization_faied = 11003
        Domain_already_used = 11005
        Areachange_is_in_use = 11006
        Ticketsystem_is_in_use = 11007
        Terminal_already_used = 11008
        DBObject_already_used = 11009 'zB. Director kann nicht in Vp konvertiert werden
        Cache_initialization_failed = 11010
        DomainTicketsystemLink_already_exists = 11011
        AreaChange_already_exists = 11012
        LocalEvent_still_in_use = 11013
        Area_in_use = 11014
        Area_already_exists = 11015
        Terminal_already_exists = 11016
        DomainNoOrName_already_used = 11017
        Rulesetname_already_used = 11018
        RulesetNo_already_used = 11019
        Ticketsystem_already_exists = 11020
        Cannot_insert_identical_rules = 11021
        Ruleset_in_use = 11022
        LocalEvent_already_exists = 11023
        Feedbackrule_already_exists = 11024
        Cannot_insert_identical_Feedbackrules = 11025
        AutoScanSchedule_already_exists = 11026
        AutoReport_already_exists = 11027
        TerminalConfig_already_exists = 11028
        UserRole_In_Use = 11029
        UserRole_Already_Exists = 11030
        Media_In_Use = 11031
        Media_Already_Exists = 11032
        Relay_System_Change_Wiped_Relay_DB = 11033
        Enable_DB_Settings_In_DB = 11034
        BlockListEntry_already_exists = 11035
        BlockListEntry_duplicate_in_list = 11036
        BlockListEntry_only_smartcardid_or_progressivenr_given = 11037

        Terminal_not_existant = 12001
        Username_or_password_incorrect = 12002
        Please_change_password = 12004
        User_blocked = 12005
        User_blocked_too_many_failed_logins = 12006
        Dongle_error = 12007
        Dongle_feature_not_enabled = 12008
        Password_Expired = 12009
        Terminal_In_Use_Send_Hard_Logon = 12010
        Password_Changed_Please_Relogon = 12011
        Security_Token_Expired = 12012
        Security_Token_Allows_Only_Password_Change = 12013
        Security_Token_Is_Not_For_Password_Change = 12014
        Username_or_Email_incorrect = 12015
        Password_Reset_Not_Expected = 12016
        Invalid_Token = 12017

        TS_communication_error = 13001
        TS_communication_timeout = 13002
        TS_initialization_error = 13003
        TS_wrong_connectionstate = 13004
        TS_wrong_username = 13006

        Internal_error = 14000
        Could_not_read_server_ini = 14001
        Insufficient_user_rights = 14002
        Insufficient_terminal_rights = 14003
        Insufficient_effective_rights = 14004
        Unknown_transactionType = 14005
        DomainTicketsystemLink_deleted = 14007
        User_already_exists = 14010
        Unsupported_operation = 14011
        New_password_must_differ_from_old_password = 14012
        No_ruleset_defined = 14013
        Invalid_scan_parameters = 14014
        Cannot_delete_default_ruleset = 14015
        OrderIDs_must_be_numeric = 14016
        Areachange_mismatch_please_log_on_again = 14017
        ScanException_already_exists = 14022
        CancellationReasonMapping_already_exists = 14023
        SharedMediumScan_Result_differs = 14024
        SharedMediumScan_cannot_commit_NOK_scans = 14025
        UserDomain_Must_Match_TerminalDomain_For_Scanning = 14026
        Server_Handles_Another_Transaction_From_Terminal = 14027
        UserDomain_Must_Match_TerminalDomain = 14028
        Blocker_Rules_Must_Not_Contain_Time_Restrictions = 14029
        Duplicate_Scan_Exceptions_Transmitted = 14039
        Too_Many_Active_Events = 14040
        No_PrintAtHome_Ticket = 14041
        Terminal_Locked = 14042
        Cannot_Delete_Initial_Source_Area = 14043
        Terminal_In_Use_Please_Relogon = 14044
        Relay_No_Credentials_Found = 14045
        Relay_Cant_Reach_Parent_Node = 14046
        Event_List_Changed_In_The_Meantime = 14047
        ALL_ALL_Rules_not_allowed = 14048
        Invalid_Event_CP_Key = 14049
        EventRuleSetAnalysis_Requires_Active_Events = 14050
        InvitationLinks_Can_Only_Be_Sent_To_New_Users = 14051
        EMail_Address_Required = 14052
        Reset_Password_Link_Required = 14053
        Cannot_delete_scheduled_event = 14054
        CheckIn_OrganizerID_Or_Token_Incorrect = 14055

        Server_serialization_failed = 15001
        Cannot_parse_transaction_parameter = 15002
        Server_deserialization_failed = 15003

        CL_serialization_failed = 16001
        CL_deserialization_failed = 16002
        CL_communication_error = 16003
        CL_communication_timeout = 16004
        CL_General_server_error = 16005
        CL_communication_error_LocalLogin_unsuccesful = 16006
        CL_public_key_unknown = 16007
        CL_configBarcode_information_missing = 16008
        CL_signature_verification_failed = 16009
        CL_wrong_barcodeType = 16010
        CL_could_not_initialize_printer = 16011
        CL_printer_not_initialized = 16012
        CL_Application_Terminating_For_Update = 16013
        CL_Another_Client_Instance_Running = 16014
        CL_Client_Back_Button_Pressed = 16015
        CL_Wrong_Settings_Pin = 16016
        CL_Invalid_EMail_Address_Format = 16017
        CL_Invalid_PersonalizationBarcode = 16018
        CL_Config_Expired = 16019
        CL_Config_Barcode_Expired = 16020

        CL_Scanner_Init_Failed = 16201
        CL_Scanner_EMDKManager_Creation_Failed = 16202
        CL_Scanner_BarcodeManager_Creation_Failed = 16203
        CL_Scanner_Device_Init_Failed = 16204
        CL_Scanner_Device_Set_Symbologies_Failed = 16205
        CL_Scanner_Start_Scan_Failed = 16206
        CL_Scanner_Pause_Failed = 16207
        CL_Scanner_Resume_Failed = 16208
        CL_Scanner_Restart_Failed = 16209
        CL_Scanner_Shutdown_Failed = 16210
        CL_Scanner_Start_SoftRead_Failed = 16211
        CL_Scanner_Stop_SoftRead_Failed = 16212
        CL_Scanner_Toggle_Flashlight_Failed = 16213

        CL_Nfc_Session_Invalidated = 16301
        CL_Nfc_SessionTimeout = 16302
        CL_Nfc_Error_Read_Tag = 16303
        CL_Nfc_Error_Empty_Tag = 16304
        CL_Nfc_Error_Missing_Tag = 16305
        CL_Nfc_Error_NotSupported_Tag = 16306
        CL_Nfc_Error_NotCompliant_Tag = 16307

        Another_Synchronization_is_running = 18001
        Synchronization_Cache_in_Update = 18002
    End Enum
#End Region

    ''' <summary>
    ''' Set by every constructor, directly or through delegation, and read by errorCode, ToString,
    ''' Message and toErrorRX.
    ''' </summary>
    Private _errorCode As eErrorCode

    ''' <summary>
    ''' Shared by all instances and matches the first five-digit number in square brackets anywhere
    ''' in a message, e.g. "[10020]" in "Save failed [10020]".
    ''' </summary>
    Private Shared _EvacExRegEx As New Regex("\[[0-9][0-9][0-9][0-9][0-9]\]")

    ''' <summary>
    ''' Uses the enum member name as the message text, so New(Area_not_found) carries the message
    ''' "Area_not_found".
    ''' </summary>
    Public Sub New(ByVal errCode As eErrorCode)
        Me.New(errCode, errCode.ToString)
    End Sub

    ''' <summary>
    ''' Prefixes the base exception text (type, message and stack trace) with the code name in upper
    ''' case, e.g. "AREA_NOT_FOUND: " followed by that text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return _errorCode.ToString.ToUpper & ": " & MyBase.ToString
    End Function

    ''' <summary>
    ''' Returns only the upper-cased code name, not the text given to the constructor. Code that
    ''' needs that text, as toErrorRX does, reads MyBase.Message.
    ''' </summary>
    Public Function Message() As String
        Return _errorCode.ToString.ToUpper
    End Function

    ''' <summary>
    ''' Same as the one-argument form, but keeps the causing exception as InnerException.
    ''' </summary>
    Public Sub New(ByVal errCode As eErrorCode, innerException As Exception)
        Me.New(errCode, errCode.ToString, innerException)
    End Sub

    Public Sub New(ByVal errCode As eErrorCode, ByVal message As String)
        MyBase.New(message)
        _errorCode = errCode
    End Sub

    Public Sub New(ByVal errCode As eErrorCode, ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
        _errorCode = errCode
    End Sub

    ''' <summary>
    ''' Rebuilds an exception from the wire structure: errorText is decoded with SerDes.deSerStr and
    ''' errorType becomes the code. This is the inverse of toErrorRX.
    ''' </summary>
    Public Sub New(ByVal errorRX As TransDef.errorRX)
        MyBase.New(SerDes.deSerStr(errorRX.errorText))
        _errorCode = errorRX.errorType
    End Sub

    Public ReadOnly Property errorCode() As eErrorCode
        Get
            Return _errorCode
        End Get
    End Property

    ''' <summary>
    ''' Packs the code and the base message text for sending, with 1024 as the width handed to
    ''' SerDes.serStr for the text.
    ''' </summary>
    Public Function toErrorRX() As TransDef.errorRX
        Return New TransDef.errorRX With {.errorType = _errorCode,
                                          .errorText = SerDes.serStr(MyBase.Message, 1024)}
    End Function

    ''' <summary>
    ''' Always returns an EVACException whose message is ex.Message and whose InnerException is ex.
    ''' This holds even when the code was found only in an inner exception.
    ''' </summary>
    Public Shared Function createEvacException(ex As Exception) As EVACException
        Dim code As eErrorCode
        code = findErrorCode(ex)
        ' With no bracketed code anywhere in the chain the result falls back to Internal_error
        ' (14000), so this method never yields Unset.
        If code = eErrorCode.Unset Then code = eErrorCode.Internal_error

        Return New EVACException(code, ex.Message, ex)
    End Function

    ''' <summary>
    ''' Wraps ex only when a code can be found; otherwise it returns the same instance unchanged, so
    ''' callers can rethrow the result either way.
    ''' </summary>
    Public Shared Function getEx(ex As Exception) As Exception
        If findErrorCode(ex) <> eErrorCode.Unset Then
            Return createEvacException(ex)
        Else
            Return ex
        End If
    End Function

    ''' <summary>
    ''' True exactly when findErrorCode yields something other than Unset, which is the case in
    ''' which getEx wraps.
    ''' </summary>
    Public Shared Function CanBeConvertedToEvacException(ex As Exception) As Boolean
        If findErrorCode(ex) <> eErrorCode.Unset Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Searches ex.Message first and only descends into InnerException when that message has no
    ''' bracketed code, so the outermost code wins. Example: an outer "Call failed" with an inner
    ''' "Timeout [13002]" yields 13002, TS_communication_timeout.
    ''' </summary>
    Public Shared Function findErrorCode(ex As Exception) As eErrorCode
        Dim nr As eErrorCode
        Dim m As Match = _EvacExRegEx.Match(ex.Message)

        If m.Success Then
            Try
                ' Substring(1, 5) drops the opening bracket and keeps the five digits. CType does
                ' not check that the number is a defined member, so "[12345]" yields the value
                ' 12345, which is not Unset.
                nr = CType(Integer.Parse(m.Value.Substring(1, 5)), eErrorCode)
            Catch exc As Exception
                nr = EVACException.eErrorCode.Unset
            End Try
        Else
            ' Reaching the end of the chain without a match gives Unset.
            If ex.InnerException Is Nothing Then
                nr = eErrorCode.Unset
            Else
                nr = findErrorCode(ex.InnerException)
            End If
        End If
        Return nr
    End Function
End Class
