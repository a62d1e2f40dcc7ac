' A single Name for the PartyLookups table, inserted by StorePartyLookup.
Namespace Domain
    Public Class PartyLookup
        Public Property Name As String
    End Class
End Namespace
