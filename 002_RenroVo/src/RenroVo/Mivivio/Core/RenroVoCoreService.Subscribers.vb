Imports RenleTro.Logger
Imports RenleTro.RenroVo.Mivivio.Core
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports RenleTro.RFID.EPCglobal.Version1

Namespace RenroVo.Mivivio.Core
Partial Public Class RenroVoCoreService
    Implements ICoreService

#Region "Events"

    '''<summary>
    '''If enabled, it will post all new observations as an event to the user 
    '''</summary>
    '''<remarks>Each instance of a connected client will apear as a new instance of this class</remarks>
    Public Delegate Sub ClientTransactionReceivedDelegate(ByVal StnMaster As StationMaster, ByVal TransactionType As String)

    '''<summary>
    '''Posts a change of status (ie. Connect/Disconnect) as an event to the user 
    '''</summary>
    Public Delegate Sub ClientConnectionChangeDelegate(ByVal StnMaster As StationMaster, ByVal IsLoggedOn As Boolean)

    '''<summary>
    '''Posts status messages received from the user as an event
    '''</summary>
    Public Delegate Sub ClientStatusUpdatedDelegate(ByVal StnMaster As StationMaster, ByVal StnStatus As StationStatus)

    Private Shared Sub RemoveAllServiceSubscribers(ByVal Events As List(Of ICoreServiceEvents))
        ' On an empty list nothing is done and the list is not cleared.
        If Events.Count > 0 Then
            For Each ClientEvent As ICoreServiceEvents In Events
                Try
                    ' A failure on one entry is swallowed so the others are still removed.
                    RemoveSubscriber(ClientEvent)
                Catch ex As Exception
                End Try
            Next

            ' Emptied so the caller cannot process the same entries a second time.
            Events.Clear()
        End If
    End Sub

    Private Shared Sub RemoveSubscriber(ByVal e As ICoreServiceEvents)
        SyncLock Subscribers
            Try
                Subscribers.Remove(e)
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

#End Region

End Class
End Namespace
