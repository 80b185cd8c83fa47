' Defines the serializable reply to a table query: CoreTableMasterResponse carries an auth token
' and a list of TableMaster rows, or an error code and message through the CoreMessage
' constructor. Each TableMaster holds one table entry with its description, status and time stamp,
' and the Order values fix member order when serialized.
Imports System.Runtime.Serialization

Namespace RenleTro.RenroVo.Mivivio.Core

  ''' <summary>
  ''' response object from core daemon for a table query
  ''' </summary>
  <DataContract()> _
  <Serializable()> _
  <CLSCompliant(False)> _
  <DebuggerDisplay("{ToString(),nq}")> _
  Public Class CoreTableMasterResponse
    Inherits CoreMessage

    <DataMember(IsRequired:=True, Order:=0)> _
    Public AuthToken As String
    ''' <summary>
    ''' Optional, so a received response may have no list and readers should allow for Nothing.
    ''' </summary>
    <DataMember(IsRequired:=False, Order:=1)> _
    Public TableMasterList As List(Of TableMaster)

    Public Sub New()
      MyBase.New()
    End Sub
    Public Sub New(ByVal ErrCode As RenleTro.RenroVo.Mivivio.Core.ErrorCode, ByVal ErrMsg As String)
      MyBase.New(ErrCode, ErrMsg)
    End Sub
    ''' <summary>
    ''' Keeps the caller's list reference as given; VB implicitly calls the parameterless base
    ''' constructor first.
    ''' </summary>
    Public Sub New(ByVal AuthToken As String, ByVal pTableMaster As List(Of TableMaster))
      Me.AuthToken = AuthToken
      Me.TableMasterList = pTableMaster
    End Sub

  End Class
  ''' <summary>
  ''' An Entry from the TableMaster
  ''' </summary>
  <DataContract()> _
  <Serializable()> _
  Public Class TableMaster
    <DataMember(IsRequired:=True, Order:=0)> _
    Public RecordId As Long
    <DataMember(IsRequired:=True, Order:=1)> _
    Public TableName As String
    <DataMember(IsRequired:=True, Order:=2)> _
    Public TableEntry As String
    <DataMember(IsRequired:=True, Order:=3)> _
    Public Description As String
    <DataMember(IsRequired:=True, Order:=4)> _
    Public Status As String
    <DataMember(IsRequired:=True, Order:=5)> _
    Public TimeStamp As Date

    Public Sub New()
      'admits a blank entry
    End Sub
    ''' <summary>
    ''' RecordId stays 0 here, and TimeStamp takes the local time at construction.
    ''' </summary>
    Public Sub New(TableName As String, TableEntry As String, Desc As String, Status As String)
      Me.TableName = TableName
      Me.TableEntry = TableEntry
      Me.Description = Desc
      Me.Status = Status
      TimeStamp = Now
    End Sub

  End Class
End Namespace
