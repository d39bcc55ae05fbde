' Stand-in for the WUApiLib COM interop of the Windows Update Agent (wuapi.dll), which no registry
' serves here. Only the interfaces and members WindowsUpdateScanner calls are declared. The agent
' is Windows' own and nothing here activates it: UpdateSession, UpdateServiceManager,
' SystemInformation and UpdateDownloader are reached only through COM activation by CLSID, which
' fails on a machine without the agent, and UpdateCollection, a coclass the scanner creates with
' New, fails the same way.
Imports System.Runtime.InteropServices

Namespace WUApiLib

    Public Interface UpdateSession
        Property ClientApplicationID As String
        Function CreateUpdateSearcher() As IUpdateSearcher
        Function CreateUpdateDownloader() As UpdateDownloader
        Function CreateUpdateInstaller() As IUpdateInstaller
    End Interface

    Public Interface UpdateServiceManager
        ReadOnly Property Services As IUpdateServiceCollection
        Sub AddService2(serviceID As String, flags As Integer, authorizationCabPath As String)
    End Interface

    ''' <summary>Enumerated with For Each; its items are IUpdateService.</summary>
    Public Interface IUpdateServiceCollection
        Inherits IEnumerable
    End Interface

    Public Interface IUpdateService
        ReadOnly Property ServiceID As String
    End Interface

    Public Interface SystemInformation
        ReadOnly Property RebootRequired As Boolean
    End Interface

    Public Interface IUpdateSearcher
        ''' <summary>0 = default, 1 = managed server, 2 = Windows Update, 3 = others.</summary>
        ReadOnly Property ServerSelection As Integer
        Function Search(criteria As String) As ISearchResult
    End Interface

    Public Interface ISearchResult
        ReadOnly Property Updates As UpdateCollection
    End Interface

    Public Interface IUpdateIdentity
        ReadOnly Property UpdateID As String
    End Interface

    Public Interface IUpdate
        ReadOnly Property Identity As IUpdateIdentity
        ReadOnly Property Title As String
        ReadOnly Property Description As String
        ReadOnly Property EulaAccepted As Boolean
        Sub AcceptEula()
    End Interface

    Public Interface IUpdate5
        Inherits IUpdate
        ReadOnly Property BrowseOnly As Boolean
    End Interface

    Public Interface UpdateDownloader
        Property Updates As UpdateCollection
        Function Download() As IDownloadResult
    End Interface

    Public Interface IDownloadResult
        ReadOnly Property ResultCode As Integer
    End Interface

    Public Interface IUpdateInstaller
        Property Updates As UpdateCollection
        Function Install() As IInstallationResult
    End Interface

    Public Interface IInstallationResult
        ReadOnly Property ResultCode As Integer
        ReadOnly Property RebootRequired As Boolean
    End Interface

    ''' <summary>The agent's update list, created by the agent itself: its constructor fails here.</summary>
    Public Class UpdateCollection
        Public Sub New()
            ' REGDB_E_CLASSNOTREG, as COM answers for a class that no server registers.
            Throw New COMException("Class not registered: the Windows Update Agent is not available on this machine.", &H80040154)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Throw New NotSupportedException()
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As IUpdate
            Get
                Throw New NotSupportedException()
            End Get
        End Property

        Public Function Add(value As IUpdate) As Integer
            Throw New NotSupportedException()
        End Function
    End Class

End Namespace
