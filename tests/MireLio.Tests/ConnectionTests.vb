Imports System.Security.Cryptography
Imports System.Text

Public Class ConnectionTests
    Implements IClassFixture(Of StandIns)

    Private ReadOnly _standIns As StandIns
    ''' <summary>
    ''' Collects each UBLError raised by a Fits_Ulb made through NewFits, written as "number:
    ''' message". xUnit builds a new ConnectionTests for every test, so the list starts empty each
    ''' time, while the StandIns database is shared.
    ''' </summary>
    Private ReadOnly _errors As New List(Of String)

    Public Sub New(standIns As StandIns)
        _standIns = standIns
    End Sub

    Private Function NewFits() As Fits_Ulb
        Dim fits As New Fits_Ulb
        AddHandler fits.UBLError, Sub(number, message) _errors.Add(number & ": " & message)
        Return fits
    End Function

    ''' <summary>
    ''' The password as MyConnection takes it: TripleDES (key and IV from the SHA1 hash of the key),
    ''' Base64, then that text's UTF-8 bytes in Base64 again.
    ''' </summary>
    Private Shared Function Encrypted(password As String) As String
        ' The key text is reversed and its UTF-16 bytes are hashed with SHA1. The 20-byte hash
        ' fills the first 20 of the 24 key bytes, leaving the last 4 as zero. Its first 8 bytes
        ' serve as the IV.
        Dim hash = SHA1.Create().ComputeHash(Encoding.Unicode.GetBytes(StrReverse("YOUR_DECRYPTION_KEY")))
        Using des = TripleDES.Create()
            Dim key(23) As Byte
            Array.Copy(hash, key, 20)
            Dim plain = Encoding.Unicode.GetBytes(password)
            Dim cipher = des.CreateEncryptor(key, hash.Take(8).ToArray()).TransformFinalBlock(plain, 0, plain.Length)
            Return Convert.ToBase64String(Encoding.UTF8.GetBytes(Convert.ToBase64String(cipher)))
        End Using
    End Function

    <Fact>
    Public Sub MyConnection_1_ConnectsWithThePlainPassword()
        Assert.True(NewFits().MyConnection_1(_standIns.Server, "Hotel", StandIns.User, StandIns.Password))
        Assert.Empty(_errors)
    End Sub

    <Fact>
    Public Sub MyConnection_1_ReportsAWrongPasswordOrWindowsLoginAsError1()
        Assert.False(NewFits().MyConnection_1(_standIns.Server, "Hotel", StandIns.User, "wrong"))
        ' The login failure returns False with exactly one error, numbered 1, that carries the
        ' server's message. Single fails the test if more than one error was raised.
        Assert.StartsWith("1: Login failed for user 'hotel'.", _errors.Single())
        _errors.Clear()
        ' An empty user and password must also fail as error 1, whatever the message text is.
        Assert.False(NewFits().MyConnection_1(_standIns.Server, "Hotel", "", ""))
        Assert.StartsWith("1: ", _errors.Single())
    End Sub

    <Fact>
    Public Sub MyConnection_DecryptsThePassword()
        Assert.True(NewFits().MyConnection(_standIns.Server, "Hotel", StandIns.User, Encrypted(StandIns.Password)))
        Assert.Empty(_errors)
        Assert.False(NewFits().MyConnection(_standIns.Server, "Hotel", StandIns.User, Encrypted("wrong")))
        Assert.StartsWith("1: Login failed", _errors.Single())
    End Sub

    <Fact>
    Public Sub MyConnection_ConnectsWithoutTheHotelsKvk()
        ' This changes the shared database, so Finally restores the kvk the other tests expect
        ' even when an assertion fails.
        _standIns.Execute("update tblHotelIDs set kvk = null")
        Try
            Assert.True(NewFits().MyConnection_1(_standIns.Server, "Hotel", StandIns.User, StandIns.Password))
            Assert.True(NewFits().MyConnection(_standIns.Server, "Hotel", StandIns.User, Encrypted(StandIns.Password)))
            Assert.Empty(_errors)
        Finally
            _standIns.Execute("update tblHotelIDs set kvk = '12345678'")
        End Try
    End Sub

    <Fact>
    Public Sub FactuurNr_LoadsTheDocumentsPeppolIdentification()
        Dim fits = NewFits()
        Assert.True(fits.MyConnection_1(_standIns.Server, "Hotel", StandIns.User, StandIns.Password))
        ' Setting FactuurNr loads the document, and EAS and PeppolIdentification are read straight
        ' after it.
        fits.FactuurNr = 1005
        Assert.Empty(_errors)
        Assert.Equal("0208", fits.EAS)
        Assert.Equal("0987654321", fits.PeppolIdentification)
    End Sub

    <Fact>
    Public Sub FactuurNr_ReportsAFailingQueryAsError2()
        ' No connection is made first, so the query triggered by FactuurNr fails and is reported
        ' as error 2.
        NewFits().FactuurNr = 2001
        Assert.StartsWith("2: ", _errors.Single())
    End Sub
End Class
