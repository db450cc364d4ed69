''' <summary>
''' Each member is a distinct bit so the options can be combined with Or.
''' </summary>
<Flags>
Public Enum TSFlags
    None = 0
    PushScanData = 1
    FetchTDChunks = 2
    PollEntryStatusInquiries = 4
    EnableFreeSeasonTickets = 8
    ''' <summary>
    ''' When adding a member, use the next power of two, 32.
    ''' </summary>
    BlocklistNonPrePersonalizedTicketsByDefault = 16
End Enum

''' <summary>
''' Interface implemented by application to get called pre-Login or post-Login
''' </summary>
Public Interface ILoginCallbacks
    ''' <summary>
    ''' is called when the library wants the user to be asked if he wants to log in without synchronization
    ''' </summary>
    Function ConfirmHardLogin() As Boolean
    ''' <summary>
    ''' is called when the library wants the user to be asked if he wants to update the client software
    ''' </summary>
    Function ConfirmClientUpdate() As Boolean
    ''' <summary>
    ''' is called when the terminal and it's terminal settings have been fetched from the server
    ''' </summary>
    Sub ApplyTerminalSettings(clientSettings As ClientSettings, symbologies As List(Of SymbologyInfo), disableOtherSymbologies As Boolean, areachanges As List(Of ClientSession.AreaChange))
    ''' <summary>
    ''' Current Status of initialization
    ''' </summary>
    Sub LoginStatusChanged(statusString As String)
End Interface

''' <summary>
''' Interface which must be implemented by application to be notified of general connectionstate changes
''' </summary>
Public Interface IConnectionStateChanged
    ''' <summary>
    ''' State of connection to selnozos 2-Way Access Server has changed
    ''' </summary>
    Sub ConnectionStateChanged(connectionState As ClientSession.eConnectionFlags)
    ''' <summary>
    ''' Exceptions thrown on communication with Server
    ''' </summary>
    Sub ConnectionErrorOccured(ex As Exception)
End Interface
''' <summary>
''' Interface which must be implemented by application to be notified if Syncstatus has changed
''' </summary>
Public Interface ISyncFrontend
    Inherits IConnectionStateChanged
    ''' <summary>
    ''' State of Sync has changed
    ''' idling occurs right after login and between two sync-processes or if sync is aborted because of light or destructive connection errors
    ''' starting is called during login and between two sync-processes and will turn to syncing if communication to server is expected
    ''' syncing is entered when the device starts communicating with the server. It can go back to "starting" or "idling" if the device is in a processing state (usually downloading)
    ''' pending marks a sync to finish in the near future. it can transform to "syncing" if a processing state is entered and "idling" after each sync-process.
    ''' </summary>
    Sub SyncStateChanged(syncState As ClientSession.eSyncState)

    ''' <summary>
    ''' Exceptions thrown during Sync-Communication
    ''' </summary>
    Sub SyncErrorOccured(ex As Exception)

    ''' <summary>
    ''' Download Percentage changes
    ''' </summary>
    Sub SyncPercentageChanged(percentage As Integer)

    ''' <summary>
    ''' Eventlist has been synced an is available
    ''' </summary>
    Sub SyncedEventListChanged(eventList As List(Of ClientSession.EventData))
End Interface
