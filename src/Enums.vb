' Enums is a COM-visible container for the technical status values reported for a Peppol document.
Imports System.Runtime.InteropServices

<ComVisible(True)>
<ClassInterface(ClassInterfaceType.AutoDual)>
<GuidAttribute("E5F6A7B8-C9D0-1234-EF01-345678901234")>
Public Class Enums
    <ComVisible(True)>
    Public Enum PeppolTechnicalStatus
        ''' <summary>
        ''' The explicit numbers pin each status to a fixed integer, so reordering the members does
        ''' not change stored or exchanged values.
        ''' </summary>
        FAILED = 0
        created = 1
        sending = 2
        sent = 3
        acknowledged = 4
        accepted = 5
        rejected = 6
        invalid = 7
    End Enum

End Class
