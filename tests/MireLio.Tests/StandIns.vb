Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts the built stand-ins (dotnet stubs/NAME/bin/Debug/net10.0/NAME.dll) on free loopback
''' ports for the tests of one class: the SQL Server with the sample and test data, and the Peppol
''' API with one participant. Also connects Fits_Ulb as the hotel program does.
''' </summary>
Public Class StandIns
    Implements IDisposable

    Public Const User As String = "hotel"
    Public Const Password As String = "S3cret!"
    Public Const ApiKey As String = "supplier-key"
    Public ReadOnly Root As String
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "mirelio-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Server As String
    Public ReadOnly ApiHost As String
    Public ReadOnly Errors As New List(Of String)
    Private ReadOnly _processes As New List(Of Process)

    Public Sub New()
        Root = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(Root, "stubs"))
            Root = Path.GetDirectoryName(Root)
        End While
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, "participants.txt"), "9925:BE0987654321" & vbLf)
        Server = "127.0.0.1," & Start("SqlServer", User, Password, Path.Combine(Root, "stubs", "SqlServer", "sample.sql"), Path.Combine(Root, "tests", "MireLio.Tests", "tests.sql"))
        ApiHost = $"http://127.0.0.1:{Start("PeppolApi", ApiKey, Path.Combine(Folder, "participants.txt"), Path.Combine(Folder, "outbox"))}/"
    End Sub

    Private Function Start(name As String, ParamArray arguments() As String) As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim dll = Path.Combine(Root, "stubs", name, "bin", "Debug", "net10.0", name & ".dll")
        Dim info As New ProcessStartInfo("dotnet", $"""{dll}"" {port} " & String.Join(" ", arguments.Select(Function(a) $"""{a}""")))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Dim started = Process.Start(info)
        _processes.Add(started)
        started.StandardOutput.ReadLine()
        Return port
    End Function

    ''' <summary>
    ''' A Fits_Ulb connected with MyConnection_1, its UBLError events collected in Errors.
    ''' </summary>
    Public Function Connect() As Fits_Ulb
        Errors.Clear()
        Dim fits As New Fits_Ulb
        AddHandler fits.UBLError, Sub(number, message) Errors.Add(number & ": " & message)
        Assert.True(fits.MyConnection_1(Server, "Hotel", User, Password))
        Return fits
    End Function

    ''' <summary>
    ''' Runs one statement on the SQL Server stand-in's database.
    ''' </summary>
    Public Sub Execute(statement As String)
        Using connection As New SqlConnection($"Server={Server};Database=Hotel;User Id={User};Password={Password}")
            connection.Open()
            Call New SqlCommand(statement, connection).ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Exports one document as the hotel program does and returns Export's result.
    ''' </summary>
    Public Function Export(factuurNr As Integer, internal As Boolean, Optional fits As Fits_Ulb = Nothing) As Integer
        fits = If(fits, Connect())
        fits.PrefixInvoice = "INV"
        fits.PrefixCreditNote = "CN"
        If fits.ResultPath Is Nothing Then fits.ResultPath = Path.Combine(Folder, "out")
        fits.FactuurNr = factuurNr
        Return fits.Export(internal)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each running In _processes
            running.Kill()
        Next
    End Sub
End Class
