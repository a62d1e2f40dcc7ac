' One test a job: the legacy data a job reads, the form's controls set as a user sets them, the job run from
' the form's list and button, then the rows and files it left in the destination.
<Collection("stand-in")>
Public Class JobTests
    Public Sub New()
        StandIn.Reset()
    End Sub

    <Fact> Public Sub Instruments()
        StandIn.LegacyObjects("A1 varchar(10)", "1, 4, 0, 'WD', 'WARRANTY DEED', '', ''", "2, 4, 0, '', 'EMPTY CODE', '', ''")
        StandIn.Form()
        StandIn.Run("Instruments")
        Assert.Equal("WARRANTY DEED", StandIn.Dest("SELECT Name FROM Instruments WHERE Code = 'WD'"))
        Assert.Equal(0, CInt(StandIn.Dest("SELECT COUNT(*) FROM Instruments WHERE Name = 'EMPTY CODE'")))
    End Sub
End Class
