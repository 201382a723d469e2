Imports System.Xml
Imports bravania.Common
Imports Xunit

Public Class CommonTests

    ''' <summary>
    ''' Parses the XML and passes its root element to the section handler's Create, as the
    ''' configuration system would. The values are then read back through shared properties, so each
    ''' call replaces what the previous test loaded. The second test relies on keys that are left
    ''' out going back to their defaults.
    ''' </summary>
    Private Shared Sub LoadSection(ByVal xml As String)
        Dim doc As New XmlDocument()
        doc.LoadXml(xml)
        Dim handler As New bravaniaConfiguration()
        handler.Create(Nothing, Nothing, doc.DocumentElement)
    End Sub

    <Fact>
    Public Sub ConfigurationReadsEachKeyFromItsSection()
        LoadSection("<bravaniaConfiguration>" &
            "<add key=""bravania.DataAccess.ConnectionString"" value=""server=localhost;database=x"" />" &
            "<add key=""bravania.Web.PageCacheExpiresInSeconds"" value=""30"" />" &
            "<add key=""bravania.Web.EnablePageCache"" value=""false"" />" &
            "<add key=""bravania.Web.EnableSsl"" value=""true"" />" &
            "</bravaniaConfiguration>")
        Assert.Equal("server=localhost;database=x", bravaniaConfiguration.ConnectionString)
        Assert.Equal(30, bravaniaConfiguration.PageCacheExpiresInSeconds)
        Assert.False(bravaniaConfiguration.EnablePageCache)
        Assert.True(bravaniaConfiguration.EnableSsl)
    End Sub

    <Fact>
    Public Sub ConfigurationFallsBackToDefaultsWhenKeysAreAbsentOrMalformed()
        ' "soon" is not a number and "yes please" is not a boolean, so these keys fall back to 0
        ' and False. The connection string and page-cache keys are absent and take their built-in
        ' values.
        LoadSection("<bravaniaConfiguration>" &
            "<add key=""bravania.Web.PageCacheExpiresInSeconds"" value=""soon"" />" &
            "<add key=""bravania.Web.EnableSsl"" value=""yes please"" />" &
            "</bravaniaConfiguration>")
        Assert.Equal("server=localhost; User ID=bravania;database=bravania18", bravaniaConfiguration.ConnectionString)
        Assert.Equal(0, bravaniaConfiguration.PageCacheExpiresInSeconds)
        Assert.True(bravaniaConfiguration.EnablePageCache)
        Assert.False(bravaniaConfiguration.EnableSsl)
    End Sub

    <Fact>
    Public Sub PasswordsAreHashedBySha1OrMd5AndEmptyForAnyOtherFormat()
        ' Both formats give uppercase hex: 40 characters for SHA-1 and 32 for MD5.
        Assert.Equal("A9472281385AB8283715259282172009FE2BEDCA", Security.EncryptPassword("test", "sha1"))
        Assert.Equal("09A3F6B815B8D66FF3C329408E910EA0", Security.EncryptPassword("test", "md5"))
        ' The format name is matched with its case, so "SHA1" gives an empty string rather than a
        ' hash.
        Assert.Equal("", Security.EncryptPassword("test", "SHA1"))
    End Sub

End Class
