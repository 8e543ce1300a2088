' Builds a COM-visible class that holds invoice and customer state and loads the issuing company's
' settings from SQL Server. A caller first calls MyConnection or MyConnection_1. Either one stores
' a connection string, then reads the newest Reg row and several dbo.fx_getparam values into a
' fresh MF_Settings object kept in _MF_Settings. Errors are reported through the UBLError event
' together with a False return, not thrown to the caller. The remaining properties let the caller
' set Peppol customer identifiers and document prefixes, and read back the assembly version and
' the resulting file.
Imports System.Runtime.InteropServices.ComTypes
Imports System.Text
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports System.Net.Http.Headers
Imports UblSharp
Imports Microsoft.SqlServer.Server
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports Microsoft.Win32


<ComClass(Fits_Ulb.ClassId, Fits_Ulb.InterfaceId, Fits_Ulb.EventsId)>
Partial Public Class Fits_Ulb
    Implements IDisposable

    ''' <summary>
    ''' The ComClass attribute on the class reads these three constants as its COM class, interface
    ''' and events identities, so changing them changes how COM clients find the class.
    ''' </summary>
    Public Const ClassId As String = "57eeb708-dbbe-4286-a498-c2c19bd32925"
    Public Const InterfaceId As String = "bf9bcada-ea7f-4a7f-8975-7fbdf4bc4d1f"
    Public Const EventsId As String = "1d009cac-a66f-40c3-bee9-8efa5eea82e6"

    ''' <summary>
    ''' Raised by both connection methods with code 1 and the exception message when opening or
    ''' querying fails.
    ''' </summary>
    Public Event UBLError As UBLErrorEventHandler
    Private NRThread As Threading.Thread
    Private _FactuurNr As Integer
    Private _ConnectionString As String
    Private _InvoiceHeader As InvoiceHeader
    Private _pdfFilename As String = Nothing
    Private _MF_Settings As MF_Settings
    Private _CustHeader As CustHeader
    Private _FacturatieID As Integer
    Private _NoteInvoiceID As Integer
    Private _IsInvoice As Boolean
    Private _IsCreditNote As Boolean
    Private _IsCreditedInvoice As Boolean
    Private _IsCreditedNoteInvoice As Boolean
    Private _RefOrder As String
    Private _FactDate As Date
    ''' <summary>
    ''' Nullable, unlike _FactDate, so "no due date" can be held apart from any real date.
    ''' </summary>
    Private _DueDate As Date?
    Private _Paid As Double = 0
    Private _ResultPath As String
    Private m_PrefixInvoice As String
    Private m_PrefixCreditNote As String
    Private _BankAccountID As Integer
    Private _IBAN As String
    Private _BIC As String
    Private _OGM As String
    Private _ResultingFile As String
    Private _CustomerPartyEndpoint As String
    Private _CustomerPartySchemeID As String
    Private _RegistrationName As String
    Public Property CustomerPartyEndpoint As String
        Get
            Return _CustomerPartyEndpoint
        End Get
        Set(value As String)
            _CustomerPartyEndpoint = value
        End Set
    End Property
    Public Property CustomerPartySchemeID As String
        Get
            Return _CustomerPartySchemeID
        End Get
        Set(value As String)
            _CustomerPartySchemeID = value
        End Set
    End Property

    ''' <summary>
    ''' Holds only what the caller assigns; the connection methods fill
    ''' _MF_Settings.RegistrationName from the database and do not touch this field.
    ''' </summary>
    Public Property RegistrationName As String
        Get
            Return _RegistrationName
        End Get
        Set(value As String)
            _RegistrationName = value
        End Set
    End Property
    ''' <summary>
    ''' Reports the version of the assembly this class is built into, read through
    ''' My.Application.Info.
    ''' </summary>
    ReadOnly Property DllVersion As String
        Get
            Return My.Application.Info.Version.ToString
        End Get
    End Property
    ReadOnly Property ResultingFile As String
        Get
            Return _ResultingFile
        End Get
    End Property
    ''' <summary>
    ''' Exposes the Boolean flag as 1 or 0 rather than True or False.
    ''' </summary>
    Friend ReadOnly Property IsInvoice As Integer
        Get
            If _IsInvoice Then
                Return 1
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Takes the password exactly as given, while MyConnection first decodes and decrypts it. The
    ''' result and the settings it loads are otherwise the same.
    ''' </summary>
    Public Function MyConnection_1(Server As String, Database As String, User As String, Password As String) As Boolean
        ' If either User or Password is empty, Windows integrated authentication is used and both
        ' values are ignored.
        If User = "" OrElse Password = "" Then

            _ConnectionString = String.Format("Server={0};Database={1};Trusted_Connection = true", Server, Database)
        Else
            _ConnectionString = String.Format("Server={0};Database={1};User Id={2};Password={3}", Server, Database, User, Password)
        End If

        ' A new settings object replaces any earlier one before the query runs. If the query fails
        ' partway, the fields already read stay filled, and _ConnectionString stays set either
        ' way.
        _MF_Settings = New MF_Settings

        Dim mycommand As New SqlCommand
        Dim strsql As String
        Using myConnection As New SqlConnection(_ConnectionString)
            Try
                myConnection.Open()

                ' TOP (1) with ORDER BY id DESC picks the Reg row with the highest id. Every
                ' column except Kvk is wrapped in isnull, so reading them never meets DBNull.
                strsql = "SELECT TOP (1) isnull([Line1],N'') Line1
, isnull([Line2],N'') Line2
, isnull([Line3],N'') Line3
, isnull([Line4],N'') Line4
, isnull([Line5],N'') Line5
, isnull(dbo.fx_getparam('COMPANY_BTW_COUNTRY'),N'') Country
, isnull(dbo.fx_getparam('COMPANY_TEL'),N'') Tel
, isnull(dbo.fx_getparam('COMPANY_FAX'),N'') Fax
, isnull(dbo.fx_getparam('COMPANY_EMAIL'),N'') eMail 
, isnull(dbo.fx_getparam('COMPANY_LEGALFORM'),N'') CompanyLegalForm 
, isnull(dbo.fx_getparam('PeppolSchemeID'),N'') SchemeID
, isnull(dbo.fx_getparam('PeppolIdentification'),N'') Identification
, isnull(dbo.fx_getparam('RegistrationName'),N'') RegistrationName
, (select kvk from tblHotelIDs where IDHotel = 1) Kvk
FROM [dbo].[Reg] ORDER BY [id] DESC;"
                With mycommand

                    .Connection = myConnection
                    .CommandType = CommandType.Text
                    .CommandText = strsql

                    ' With SingleRow and TOP (1), the loop body runs at most once. When Reg is
                    ' empty, nothing is read, the settings keep their defaults, and the method
                    ' still returns True.
                    Using myreader = .ExecuteReader(CommandBehavior.SingleRow)
                        If myreader.HasRows Then
                            Do While myreader.Read
                                _MF_Settings.Firma = myreader.Item("Line1")
                                _MF_Settings.StreetName = myreader.Item("Line2")
                                _MF_Settings.Adres = myreader.Item("Line3")
                                ' Dots are stripped from the VAT text, so "BE 0123.456.789"
                                ' becomes "BE 0123456789".
                                _MF_Settings.BTW = myreader.Item("Line5").replace(".", "")
                                _MF_Settings.Country = myreader.Item("Country")
                                _MF_Settings.Tel = myreader.Item("Tel")
                                _MF_Settings.Fax = myreader.Item("Fax")
                                _MF_Settings.eMail = myreader.Item("eMail")
                                _MF_Settings.CompanyLegalForm = myreader.Item("CompanyLegalForm")
                                _MF_Settings.SchemeID = myreader.Item("SchemeID")
                                _MF_Settings.Identification = myreader.Item("Identification")
                                _MF_Settings.RegistrationName = myreader.Item("RegistrationName")
                                ' Kvk comes from a subquery that can yield NULL. Convert.ToString
                                ' turns DBNull into an empty string instead of failing as a direct
                                ' assignment would.
                                _MF_Settings.Kvk = Convert.ToString(myreader.Item("Kvk"))

                                Debug.Print(_MF_Settings.Postcode)
                                Debug.Print(_MF_Settings.Stad)
                            Loop
                        End If
                    End Using
                End With
                Return True
            Catch ex As Exception
                RaiseEvent UBLError(1, ex.Message)
                Return False
            End Try
        End Using
    End Function
    Public Function MyConnection(Server As String, Database As String, User As String, Password As String) As Boolean
        'Method to initialize Mainfile settings depending on Hotel settings
        If User = "" OrElse Password = "" Then
            'Windows auth
            _ConnectionString = String.Format("Server={0};Database={1};Trusted_Connection = true", Server, Database)
        Else
            'sql auth
            'decrypt password
            Dim Crypt As New ClassCrypt
            ' The stored password is Base64-decoded first and only then decrypted, so callers must
            ' pass it in that encoded, encrypted form.
            Dim cpher As String = Base64Decode(Password)
            ' StrReverse is applied to the key argument before DecryptData receives it.
            Dim strPassword As String = Crypt.DecryptData(cpher, StrReverse("YOUR_DECRYPTION_KEY"))
            ' The decrypted plain password goes into the stored connection string, which is used
            ' for this query and kept in _ConnectionString.
            _ConnectionString = String.Format("Server={0};Database={1};User Id={2};Password={3}", Server, Database, User, strPassword)
        End If
        'mysettings fillup
        _MF_Settings = New MF_Settings
        Dim mycommand As New SqlCommand
        Dim strsql As String
        'using to ensure disposing connection
        Using myConn As New SqlConnection(_ConnectionString)
            Try
                myConn.Open()
                'take settings from configuration
                strsql = "SELECT TOP (1) isnull([Line1],N'') Line1
, isnull([Line2],N'') Line2
, isnull([Line3],N'') Line3
, isnull([Line4],N'') Line4
, isnull([Line5],N'') Line5
, isnull(dbo.fx_getparam('COMPANY_BTW_COUNTRY'),N'') Country
, isnull(dbo.fx_getparam('COMPANY_TEL'),N'') Tel
, isnull(dbo.fx_getparam('COMPANY_FAX'),N'') Fax
, isnull(dbo.fx_getparam('COMPANY_EMAIL'),N'') eMail 
, isnull(dbo.fx_getparam('COMPANY_LEGALFORM'),N'') CompanyLegalForm 
, isnull(dbo.fx_getparam('PeppolSchemeID'),N'') SchemeID
, isnull(dbo.fx_getparam('PeppolIdentification'),N'') Identification
, isnull(dbo.fx_getparam('RegistrationName'),N'') RegistrationName
, (select kvk from tblHotelIDs where IDHotel = 1) Kvk
FROM [dbo].[Reg] ORDER BY [id] DESC;"
                With mycommand

                    .Connection = myConn
                    .CommandType = CommandType.Text
                    .CommandText = strsql

                    ' The same single-row read as MyConnection_1: an empty Reg table leaves
                    ' default settings and still returns True.
                    Using myreader = .ExecuteReader(CommandBehavior.SingleRow)
                        If myreader.HasRows Then
                            Do While myreader.Read
                                _MF_Settings.Firma = myreader.Item("Line1")
                                _MF_Settings.StreetName = myreader.Item("Line2")
                                _MF_Settings.Adres = myreader.Item("Line3")
                                ' Dots are removed from the VAT number held in Line5, as in
                                ' MyConnection_1.
                                _MF_Settings.BTW = myreader.Item("Line5").replace(".", "")
                                _MF_Settings.Country = myreader.Item("Country")
                                _MF_Settings.Tel = myreader.Item("Tel")
                                _MF_Settings.Fax = myreader.Item("Fax")
                                _MF_Settings.eMail = myreader.Item("eMail")
                                _MF_Settings.CompanyLegalForm = myreader.Item("CompanyLegalForm")
                                _MF_Settings.SchemeID = myreader.Item("SchemeID")
                                _MF_Settings.Identification = myreader.Item("Identification")
                                _MF_Settings.RegistrationName = myreader.Item("RegistrationName")
                                ' DBNull from the Kvk subquery becomes an empty string here.
                                _MF_Settings.Kvk = Convert.ToString(myreader.Item("Kvk"))
                                Debug.Print(_MF_Settings.Postcode)
                                Debug.Print(_MF_Settings.Stad)
                            Loop
                        End If
                    End Using
                End With
                Return True
            Catch ex As Exception
                ' Reports the failure with code 1 through UBLError and returns False. No exception
                ' reaches the caller.
                RaiseEvent UBLError(1, ex.Message)
                Return False
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Write-only, so a caller can set the invoice prefix but cannot read it back through this
    ''' class's interface.
    ''' </summary>
    WriteOnly Property PrefixInvoice As String
        Set(value As String)
            m_PrefixInvoice = value
        End Set
    End Property
    ''' <summary>
    ''' Write-only like PrefixInvoice, and stored in its own field for credit notes.
    ''' </summary>
    WriteOnly Property PrefixCreditNote As String
        Set(value As String)
            m_PrefixCreditNote = value
        End Set
    End Property
End Class
