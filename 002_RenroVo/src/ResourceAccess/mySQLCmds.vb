Namespace RenroVo.Mivivio.Core

''' <summary>
''' The station and antenna SQL, kept in the project's resources (Resources.resx) under these
''' names.
''' </summary>
Friend NotInheritable Class mySQLCmds

    ''' <summary>
    ''' ResourceManager.GetString returns Nothing when no resource has that name.
    ''' </summary>
    Private Shared Function Sql(ByVal name As String) As String
        Return Global.My.Resources.ResourceText.ResourceManager.GetString(name)
    End Function

    ''' <summary>
    ''' Each property is read once, when the class is first used, so later changes to the resources
    ''' are not seen; a misspelt name gives Nothing here rather than an error.
    ''' </summary>
    Friend Shared ReadOnly Property AddModifyStation As String = Sql("AddModifyStation")
    Friend Shared ReadOnly Property DeleteStation As String = Sql("DeleteStation")
    Friend Shared ReadOnly Property GetStationPortals As String = Sql("GetStationPortals")
    Friend Shared ReadOnly Property GetOnePortal As String = Sql("GetOnePortal")
    Friend Shared ReadOnly Property GetStationPortalThresholds As String = Sql("GetStationPortalThresholds")
    Friend Shared ReadOnly Property UpdtOnePortal As String = Sql("UpdtOnePortal")
    Friend Shared ReadOnly Property AddUpdtStationRdrState As String = Sql("AddUpdtStationRdrState")
    Friend Shared ReadOnly Property DeleteOnePortal As String = Sql("DeleteOnePortal")
    Friend Shared ReadOnly Property UpsertStationPortal As String = Sql("UpsertStationPortal")

End Class

End Namespace
