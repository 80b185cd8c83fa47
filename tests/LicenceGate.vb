Imports System.Reflection

''' <summary>
''' Tests begin behind the licence checks of the contract types: ActivationLicenseProvider answers a
''' check made while another is under way (_isChecking) with a runtime licence. Call Open before
''' anything touches a licensed type.
''' </summary>
Public Module LicenceGate

    Public Sub Open()
        Dim provider As Type = GetType(RenleTro.RenroVo.Mivivio.Core.CoreMessage).Assembly.GetType("Licensing.ActivationLicenseProvider", True)
        provider.GetField("_isChecking", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, True)
    End Sub

    ''' <summary>
    ''' Runs Check in a new AppDomain, whose licence state is untouched by Open.
    ''' </summary>
    Public Function InFreshDomain(ByVal Check As CrossAppDomainDelegate) As String
        Dim domain As AppDomain = AppDomain.CreateDomain("fresh", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            domain.DoCallBack(Check)
            Return CStr(domain.GetData("result"))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Function

    ''' <summary>
    ''' Writes a configuration file (Westwind's layout) holding the given settings, runs Load in a
    ''' fresh AppDomain, checks that the file was moved aside as Moved names it, and puts the
    ''' original file back. Gives what Load reported.
    ''' </summary>
    Public Function WithBrokenConfiguration(ByVal file As String, ByVal settings As String, ByVal moved As String, ByVal Load As CrossAppDomainDelegate) As String
        Dim folder As String = IO.Path.GetDirectoryName(file)
        Dim saved As String = If(IO.File.Exists(file), IO.File.ReadAllText(file), Nothing)
        Dim broken As String = "<?xml version=""1.0""?><configuration><configSections><section name=""AppConfig"" type=""System.Configuration.NameValueSectionHandler,System,Version=1.0.3300.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"" /></configSections>" &
            "<AppConfig>" & settings & "</AppConfig></configuration>"
        IO.File.WriteAllText(file, broken)
        Try
            Dim result As String = InFreshDomain(Load)
            Dim movedFile As String = IO.Directory.GetFiles(folder, moved).Single()
            Assert.Equal(broken, IO.File.ReadAllText(movedFile))
            IO.File.Delete(movedFile)
            Return result
        Finally
            If saved Is Nothing Then IO.File.Delete(file) Else IO.File.WriteAllText(file, saved)
        End Try
    End Function

End Module
