' Defines the message contract that service responses share: an abstract base holding a timestamp,
' an error code and an error message, and two concrete responses. CoreResponse adds nothing to the
' base, and NextRefResponse adds a reference number. Each type validates its license in its shared
' constructor, so the first use of a type fails if no license is granted. A new instance starts as
' a success, stamped with the current local time. SetError and ClearError then switch the message
' between error and success.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace RenleTro.RenroVo.Mivivio.Core

''' <summary>
''' The explicit namespace fixes the wire name, so it must match the peer's contract or the members
''' will not be found when deserializing.
''' </summary>
<DataContract([Namespace]:="http://schemas.datacontract.org/2004/07/RenleTro.RenroVo.Customer.Core")>
<LicenseProvider(GetType(Global.Licensing.ActivationLicenseProvider))>
Public MustInherit Class CoreMessage

    ''' <summary>
    ''' All three base members are IsRequired, so a received payload missing any of them is rejected
    ''' during deserialization.
    ''' </summary>
    <DataMember(Order:=0, IsRequired:=True)>
    Public CurrentTime As DateTime

    <DataMember(Order:=1, IsRequired:=True)>
    Public ErrCode As ErrorCode

    <DataMember(Order:=2, IsRequired:=True)>
    Public ErrMsg As String

    Shared Sub New()
        ' LicenseManager.Validate throws when no license is granted, and the exception surfaces at
        ' the type's first initialization.
        LicenseManager.Validate(GetType(CoreMessage))
    End Sub

    Public Sub New()
        CurrentTime = DateTime.Now
        ErrCode = ErrorCode.Success
        ErrMsg = ""
    End Sub


    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)

        ' Me.New() stamps CurrentTime first, and its default error fields are then overwritten.
        Me.New()

        Me.ErrCode = ErrCode
        Me.ErrMsg = ErrMsg

    End Sub

    ''' <summary>
    ''' Copies all three fields, including the source's original timestamp rather than a new one; a
    ''' Nothing Msg throws.
    ''' </summary>
    Public Sub New(ByVal Msg As CoreMessage)
        CurrentTime = Msg.CurrentTime
        ErrCode = Msg.ErrCode
        ErrMsg = Msg.ErrMsg
    End Sub

    ''' <summary>
    ''' Unlike ClearError, this leaves CurrentTime as it was.
    ''' </summary>
    Public Sub SetError(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)

        Me.ErrCode = ErrCode
        Me.ErrMsg = ErrMsg

    End Sub

    Public Sub ClearError()
        CurrentTime = DateTime.Now
        ErrCode = ErrorCode.Success
        ErrMsg = ""
    End Sub

    Public ReadOnly Property IsError As Boolean
        Get
            Return (ErrCode <> ErrorCode.Success)
        End Get
    End Property

    Public ReadOnly Property IsTxError As Boolean
        Get
            ' True for any code whose numeric value is 11 or higher; this is checked independently
            ' of IsError.
            Return (CInt(ErrCode) >= 11)
        End Get
    End Property

    Public Overrides Function ToString() As String

        Return String.Format("{0}: {1}", ErrCode.ToString(), ErrMsg)

    End Function


End Class

<DebuggerDisplay("{ToString(),nq}")>
<Serializable()>
<DataContract()>
<LicenseProvider(GetType(Global.Licensing.ActivationLicenseProvider))>
<CLSCompliant(False)>
Public Class NextRefResponse

    Inherits CoreMessage

    <DataMember(Order:=0)>
    Public NextRefNbr As Integer

    Shared Sub New()
        LicenseManager.Validate(GetType(NextRefResponse))
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub

    Public Sub New(ByVal Value As Integer)

        ' The base defaults run first, so the response reads as a success carrying Value; ToString
        ' does not include NextRefNbr.
        Me.New()

        NextRefNbr = Value

    End Sub

    Public Overrides Function ToString() As String

        Return MyBase.ToString()

    End Function

End Class

<DebuggerDisplay("{ToString(),nq}")>
<Serializable()>
<DataContract()>
<LicenseProvider(GetType(Global.Licensing.ActivationLicenseProvider))>
<CLSCompliant(False)>
Public Class CoreResponse

    Inherits CoreMessage

    Shared Sub New()
        LicenseManager.Validate(GetType(CoreResponse))
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub

    Public Overrides Function ToString() As String

        Return String.Format("{0}: {1}", ErrCode.ToString(), ErrMsg)

    End Function

End Class


End Namespace
