Imports System.ComponentModel
Imports System.Data.SqlClient
Imports RenleTro.Data
Imports RenleTro.RenroVo.Mivivio.Core
Imports RenleTro.RFID.EPCglobal.TDS

Public Class SharedLibraryTests

    Public Sub New()
        ' xUnit builds a new instance for every test, so Open runs before each one; the refusal
        ' test checks a fresh domain rather than this one.
        LicenceGate.Open()
    End Sub

    ''' <summary>
    ''' The result goes into the AppDomain data slot rather than a return value, so the caller reads
    ''' either "allowed" or the name of the exception that stopped the type's shared constructor.
    ''' </summary>
    Private Shared Sub UseContractType()
        Try
            Dim r As New CoreResponse()
            AppDomain.CurrentDomain.SetData("result", "allowed")
        Catch ex As TypeInitializationException
            ' A throw in a shared constructor reaches the caller wrapped in
            ' TypeInitializationException, so the inner exception holds the actual refusal.
            AppDomain.CurrentDomain.SetData("result", ex.InnerException.GetType().Name)
        End Try
    End Sub

    <Fact>
    Public Sub ContractTypeIsRefusedWithoutLicence()
        Assert.Equal(GetType(LicenseException).Name, LicenceGate.InFreshDomain(AddressOf UseContractType))
    End Sub

    <Fact>
    Public Sub CoreServiceLicenceProviderRefusesEveryCheck()
        ' The provider type is not public, so it is looked up by name on the core assembly, with
        ' throwOnError set so that a missing type fails the test, and then created through the
        ' nonPublic overload.
        Dim provider As LicenseProvider = CType(Activator.CreateInstance(GetType(RenroVo.Mivivio.Core.App).Assembly.GetType("Licensing.FloatingLicenseProvider", True), True), LicenseProvider)
        Assert.Null(provider.GetLicense(LicenseManager.CurrentContext, GetType(Object), Nothing, False))
        ' A second identical call checks that the refusal holds on repeated checks and is not
        ' replaced by a grant.
        Assert.Null(provider.GetLicense(LicenseManager.CurrentContext, GetType(Object), Nothing, False))
    End Sub

    <Fact>
    Public Sub DecodesKnownSgtin96Tag()
        Dim tag As New SGTIN96("3074257BF7194E4000001A85")
        Assert.Equal(3, tag.FilterValue)
        Assert.Equal(5, tag.Partition)
        Assert.Equal(614141L, tag.CompanyPrefix)
        Assert.Equal(812345L, tag.ItemReference)
        Assert.Equal(6789L, tag.SerialNumber)
        Assert.Equal("urn:epc:tag:sgtin-96:3.0614141.812345.6789", tag.GetTagURI())
        Assert.Equal("3074257BF7194E4000001A85", tag.GetHexString())
    End Sub

    <Fact>
    Public Sub RejectsTagsThatAreNotSgtin96()
        Dim tag As EPCEncoding = Nothing
        ' Parsing reports failure through False and leaves tag as Nothing instead of throwing; the
        ' eight-digit string fails on length alone.
        Assert.False(EPCEncodingFactory.TryParse("3574257BF7194E4000001A85", tag))
        Assert.Null(tag)
        Assert.False(EPCEncodingFactory.TryParse("3074257B", tag))
        Assert.True(EPCEncodingFactory.TryParse("3074257BF7194E4000001A85", tag))
        ' Unlike TryParse, the constructor throws FormatException when it refuses a 24-digit
        ' string.
        Assert.Throws(Of FormatException)(Function() New SGTIN96("307C257BF7194E4000001A85"))
    End Sub

    <Fact>
    Public Sub ValueReadersGiveDefaultsForDBNull()
        ' Each reader returns the given default for DBNull; with trimming on, trailing spaces are
        ' dropped, a short of 1 reads as True, and a string gives its first character as a Char.
        Assert.Equal("x", SqlConnectionManager.GetStringValue(DBNull.Value, "x"))
        Assert.Null(SqlConnectionManager.GetStringValue(Nothing, Nothing, True))
        Assert.Equal(-1S, SqlConnectionManager.GetShortValue(DBNull.Value, -1S))
        Assert.Equal(#1/1/1900#, SqlConnectionManager.GetDateValue(DBNull.Value, #1/1/1900#))
        Assert.Equal("ab", SqlConnectionManager.GetStringValue("ab  ", "", True))
        Assert.Equal(42L, SqlConnectionManager.GetLongValue(42, 0))
        Assert.True(SqlConnectionManager.GetBooleanValue(CShort(1), False))
        Assert.Equal("Y"c, SqlConnectionManager.GetCharValue("Yes", ChrW(0)))
    End Sub

    <Fact>
    Public Sub ParametersSendEmptyValuesAsNullOnlyWhenNullable()
        ' Nothing becomes DBNull only when the nullable flag is set, otherwise an empty string;
        ' the length argument cuts "abcdef" to "abc", Date.MinValue counts as empty, and an
        ' unsigned long maps to BigInt.
        Assert.Equal(DBNull.Value, SqlConnectionManager.AsSqlParameter("@a", CStr(Nothing), 10, True).Value)
        Assert.Equal("", SqlConnectionManager.AsSqlParameter("@a", CStr(Nothing), 10, False).Value)
        Assert.Equal("abc", SqlConnectionManager.AsSqlParameter("@a", "abcdef", 3, False).Value)
        Assert.Equal(DBNull.Value, SqlConnectionManager.AsSqlParameter("@d", Date.MinValue, True).Value)
        Assert.Equal(SqlDbType.BigInt, SqlConnectionManager.AsSqlParameter("@k", 5UL).SqlDbType)
    End Sub

End Class
