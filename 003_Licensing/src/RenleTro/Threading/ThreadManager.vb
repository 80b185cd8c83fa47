Imports System.Threading

Namespace RenleTro.Threading

''' <summary>
''' Runs ThreadMain on a background thread named Name. Stop sets ShutdownEvent, which ThreadMain
''' watches, and waits for the thread to end.
''' </summary>
Public MustInherit Class ThreadManager

    Private m_Thread As Thread

    Public ReadOnly ShutdownEvent As New ManualResetEvent(False)

    Public Overridable ReadOnly Property Name As String
        Get
            Return [GetType]().Name
        End Get
    End Property

    Protected MustOverride Sub ThreadMain()

    Public Sub Start()
        ShutdownEvent.Reset()
        m_Thread = New Thread(AddressOf ThreadMain)
        m_Thread.Name = Name
        m_Thread.IsBackground = True
        m_Thread.Start()
    End Sub

    ''' <summary>
    ''' Gives True when the thread ended within WaitMs milliseconds.
    ''' </summary>
    Public Function [Stop](Optional ByVal WaitMs As Integer = Timeout.Infinite) As Boolean
        ShutdownEvent.Set()
        If m_Thread Is Nothing Then Return True
        Return m_Thread.Join(WaitMs)
    End Function

End Class

End Namespace
