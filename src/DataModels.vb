Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Text.Json.Serialization
''' <summary>
''' Marked COM-visible with an AutoDual class interface, so COM clients get a dual interface built
''' from the public members, and the fixed GUID keeps the class identity the same across builds.
''' </summary>
<ComVisible(True)>
<ClassInterface(ClassInterfaceType.AutoDual)>
<GuidAttribute("C3D4E5F6-A7B8-9012-CDEF-123456789012")>
Public Class BaseType
    ''' <summary>
    ''' The setter is public, so any string can be assigned after construction; on
    ''' ElectronicAddressScheme such an assignment skips the key-to-code mapping that the
    ''' constructor performs.
    ''' </summary>
    Public Property Value As String = Nothing

    ''' <summary>
    ''' Returns Nothing when Value was never set.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Gives the stored text unchanged, with no formatting; for a scheme built from "DE" this
        ' returns "9930", the mapped code rather than the key that was passed in.
        Return Value
    End Function
End Class

''' <summary>
''' Holds one scheme code in the inherited Value, normalised once at construction, and carries its
''' own GUID, separate from BaseType's, for its COM class identity.
''' </summary>
<ComVisible(True)>
<ClassInterface(ClassInterfaceType.AutoDual)>
<GuidAttribute("D4E5F6A7-B8C9-0123-DEF0-234567890123")>
Public Class ElectronicAddressScheme
    Inherits BaseType

    ''' <summary>
    ''' This is an instance field, so every new scheme, including each call to a shared property
    ''' below, builds its own copy. Keys are case-sensitive with the default comparer, so "fi" is
    ''' not mapped and passes through unchanged. Entries must match the codes returned by the shared
    ''' properties below.
    ''' </summary>
    Private ReadOnly IsoCodeMapping As Dictionary(Of String, String) = New Dictionary(Of String, String) From {
        {"FI", "0212"},
        {"FI_TAX", "0213"},
        {"HU", "9910"},
        {"AD", "9922"},
        {"AL", "9923"},
        {"BA", "9924"},
        {"BE_OND", "0208"},
        {"BE", "9925"},
        {"BG", "9926"},
        {"CH", "9927"},
        {"CY", "9928"},
        {"CZ", "9929"},
        {"DE", "9930"},
        {"EE", "9931"},
        {"GB", "9932"},
        {"GR", "9933"},
        {"HR", "9934"},
        {"IE", "9935"},
        {"LI", "9936"},
        {"LT", "9937"},
        {"LU", "9938"},
        {"LV", "9939"},
        {"MC", "9940"},
        {"ME", "9941"},
        {"MK", "9942"},
        {"MT", "9943"},
        {"NL", "9944"},
        {"PL", "9945"},
        {"PT", "9946"},
        {"RO", "9947"},
        {"RS", "9948"},
        {"SI", "9949"},
        {"SK", "9950"},
        {"SM", "9951"},
        {"TR", "9952"},
        {"VA", "9953"},
        {"FR", "9957"}
    }

    ''' <summary>
    ''' A known key is swapped for its scheme code; any other text is kept as given, which lets raw
    ''' codes pass through. For example, "DE" gives Value "9930", and "9930" also gives "9930". A
    ''' null argument throws, because ContainsKey rejects null keys. An unknown code is not
    ''' rejected.
    ''' </summary>
    Sub New(value As String)
        ' The field initializer has already run when this line executes, so the mapping is filled.
        If IsoCodeMapping.ContainsKey(value) Then
            ' A found key takes two lookups, ContainsKey and then the indexer; for example
            ' "FI_TAX" matches and Value becomes "0213", and "HU" becomes "9910".
            Me.Value = IsoCodeMapping(value)
        Else
            ' Every shared property below reaches this branch, because it passes a numeric code
            ' and all keys are letters. Keys missing from the table also land here, so "UK" stays
            ' "UK" rather than becoming "9932", the code for the "GB" key.
            Me.Value = value
        End If
    End Sub

    ''' <summary>
    ''' Each access returns a new instance, so two reads are different objects; compare by Value or
    ''' ToString instead.
    ''' </summary>
    Public Shared ReadOnly Property Finland As ElectronicAddressScheme
        Get
            ' Passes the code, not the key "FI", so the lookup misses and "0212" is stored as
            ' given; the result has the same Value as New ElectronicAddressScheme("FI").
            Return New ElectronicAddressScheme("0212")
        End Get
    End Property

    ''' <summary>
    ''' Gives the same Value as the "FI_TAX" key; Finland's two schemes differ only in this code,
    ''' "0213" against "0212".
    ''' </summary>
    Public Shared ReadOnly Property FinlandTax As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("0213")
        End Get
    End Property

    ''' <summary>
    ''' The "HU" key maps here; 9910 sits outside the run from 9922 upward that the other
    ''' single-country keys follow.
    ''' </summary>
    Public Shared ReadOnly Property Hungary As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9910")
        End Get
    End Property

    ''' <summary>
    ''' "9922" opens a sequential run: each country key from "AD" to "VA", taken in alphabetical
    ''' order, gets the next code, so "AL" is 9923 and "BA" is 9924.
    ''' </summary>
    Public Shared ReadOnly Property Andorra As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9922")
        End Get
    End Property

    Public Shared ReadOnly Property Albania As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9923")
        End Get
    End Property

    Public Shared ReadOnly Property BosniaAndHerzegovina As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9924")
        End Get
    End Property

    ''' <summary>
    ''' The same country can map to two schemes: "BE_OND" gives 0208 and "BE" gives 9925. "FI_TAX"
    ''' and "FI" split the same way for Finland.
    ''' </summary>
    Public Shared ReadOnly Property BelgiumOndernemingsnummer As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("0208")
        End Get
    End Property

    Public Shared ReadOnly Property Belgium As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9925")
        End Get
    End Property

    Public Shared ReadOnly Property Bulgaria As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9926")
        End Get
    End Property

    ''' <summary>
    ''' The key is "CH", so only that two-letter code maps to "9927"; any other spelling for this
    ''' country is stored unchanged by the constructor.
    ''' </summary>
    Public Shared ReadOnly Property Switzerland As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9927")
        End Get
    End Property

    Public Shared ReadOnly Property Cyprus As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9928")
        End Get
    End Property

    Public Shared ReadOnly Property CzechRepublic As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9929")
        End Get
    End Property

    Public Shared ReadOnly Property Germany As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9930")
        End Get
    End Property

    Public Shared ReadOnly Property Estonia As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9931")
        End Get
    End Property

    Public Shared ReadOnly Property UnitedKingdom As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9932")
        End Get
    End Property

    ''' <summary>
    ''' The key is "GR", so "EL" is not mapped and passes through as plain text.
    ''' </summary>
    Public Shared ReadOnly Property Greece As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9933")
        End Get
    End Property

    Public Shared ReadOnly Property Croatia As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9934")
        End Get
    End Property

    Public Shared ReadOnly Property Ireland As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9935")
        End Get
    End Property

    Public Shared ReadOnly Property Liechtenstein As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9936")
        End Get
    End Property

    Public Shared ReadOnly Property Lithuania As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9937")
        End Get
    End Property

    ''' <summary>
    ''' The property passes "9938" directly and does not read the table, so if this code changes,
    ''' the "LU" entry must be changed with it or the two routes will give different Values.
    ''' </summary>
    Public Shared ReadOnly Property Luxemburg As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9938")
        End Get
    End Property

    Public Shared ReadOnly Property Latvia As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9939")
        End Get
    End Property

    Public Shared ReadOnly Property Monaco As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9940")
        End Get
    End Property

    Public Shared ReadOnly Property Montenegro As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9941")
        End Get
    End Property

    Public Shared ReadOnly Property Macedonia As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9942")
        End Get
    End Property

    Public Shared ReadOnly Property Malta As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9943")
        End Get
    End Property

    Public Shared ReadOnly Property Netherlands As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9944")
        End Get
    End Property

    ''' <summary>
    ''' Passes "9945", the same Value the "PL" key produces through the constructor's lookup.
    ''' </summary>
    Public Shared ReadOnly Property Poland As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9945")
        End Get
    End Property

    Public Shared ReadOnly Property Portugal As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9946")
        End Get
    End Property

    Public Shared ReadOnly Property Romania As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9947")
        End Get
    End Property

    Public Shared ReadOnly Property Serbia As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9948")
        End Get
    End Property

    Public Shared ReadOnly Property Slovenia As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9949")
        End Get
    End Property

    Public Shared ReadOnly Property Slovakia As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9950")
        End Get
    End Property

    Public Shared ReadOnly Property SanMarino As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9951")
        End Get
    End Property

    ''' <summary>
    ''' "TR" maps here, but lowercase "tr" is not a key and is kept exactly as given.
    ''' </summary>
    Public Shared ReadOnly Property Turkey As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9952")
        End Get
    End Property

    ''' <summary>
    ''' "VA" closes the sequential run at "9953", the last code in the alphabetical series that
    ''' began at "AD".
    ''' </summary>
    Public Shared ReadOnly Property VaticanCity As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9953")
        End Get
    End Property

    ''' <summary>
    ''' "FR" gives "9957". No key maps to 9954 through 9956, so those codes can appear in Value only
    ''' when they are passed in as raw text.
    ''' </summary>
    Public Shared ReadOnly Property France As ElectronicAddressScheme
        Get
            Return New ElectronicAddressScheme("9957")
        End Get
    End Property

End Class
