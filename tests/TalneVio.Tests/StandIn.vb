' What the job tests share: the SQL Server stand-in (stubs/SqlServer) started afresh for each test on a data
' folder of the tests' own (at the port App.config names), the legacy and text sources, the image folders,
' and the program's own form, whose button runs a job the way a user does.
<CollectionDefinition("stand-in", DisableParallelization:=True)>
Public Class StandInCollection
    Implements ICollectionFixture(Of StandIn)
End Class

Public Class StandIn
    Implements IDisposable

    ' The port is the one App.config names for the program; each port gets a root folder of its own.
    Private Shared ReadOnly Port As String = Text.RegularExpressions.Regex.Match(
        Configuration.ConfigurationManager.ConnectionStrings("Destination").ConnectionString, "127\.0\.0\.1,(\d+)").Groups(1).Value
    Public Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "talnevio-tests-" & Port)
    Public Shared ReadOnly TextFolder As String = Path.Combine(Root, "data", "Text")
    Public Shared ReadOnly Source As String = Path.Combine(Root, "source")
    Public Shared ReadOnly Resources As String = Path.Combine(Root, "resources")
    Private Shared ReadOnly Solution As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."))
    Private Shared server As Process

    ' Stops the stand-in, empties every folder, starts it again: the destination is made anew from the
    ' shipped schema, its resource_path pointing at Resources.
    Public Shared Sub Reset()
        Stop_()
        If Directory.Exists(Root) Then Directory.Delete(Root, True)
        Directory.CreateDirectory(TextFolder)
        Directory.CreateDirectory(Source)
        File.Copy(Path.Combine(Solution, "src", "schema.ini"), Path.Combine(TextFolder, "schema.ini"))
        Dim info As New ProcessStartInfo("mono", String.Format("""{0}"" {3} ""{1}"" ""{2}""",
            Path.Combine(Solution, "stubs", "SqlServer", "bin", "Debug", "net48", "SqlServer.exe"), Path.Combine(Root, "data"),
            Path.Combine(Solution, "src", "Destination.sql"), Port)) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        server = Process.Start(info)
        server.StandardOutput.ReadLine()
        SqlClient.SqlConnection.ClearAllPools()
        Dest("UPDATE Options SET OptionValue = @p0 WHERE OptionKey = 'resource_path'", Resources)
    End Sub

    Private Shared Sub Stop_()
        If server IsNot Nothing AndAlso Not server.HasExited Then server.Kill() : server.WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Stop_()
    End Sub

    Public Shared Function Connection(catalog As String) As SqlClient.SqlConnection
        Dim con As New SqlClient.SqlConnection("Data Source=127.0.0.1," & Port & ";Initial Catalog=" & catalog & ";User ID=t;Password=t")
        con.Open()
        Return con
    End Function

    ' Runs sql on a catalog with @p0, @p1, ... bound to values and gives back its rows.
    Public Shared Function Query(catalog As String, sql As String, ParamArray values() As Object) As DataTable
        Using con = Connection(catalog), cmd As New SqlClient.SqlCommand(sql, con)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim t As New DataTable
            t.Load(cmd.ExecuteReader())
            Return t
        End Using
    End Function

    ' The first value of the destination's answer (Nothing for no row).
    Public Shared Function Dest(sql As String, ParamArray values() As Object) As Object
        Dim t = Query("TalneVio", sql, values)
        Return If(t.Rows.Count = 0, Nothing, t.Rows(0)(0))
    End Function

    Public Shared Function Rows(sql As String, ParamArray values() As Object) As DataRowCollection
        Return Query("TalneVio", sql, values).Rows
    End Function

    ' Statements run on the legacy database, one after the other.
    Public Shared Sub Legacy(ParamArray statements() As String)
        For Each s In statements
            Query("Legacy", s)
        Next
    End Sub

    ' A legacy dbo.Object table with the columns the jobs read, and one row a call.
    Public Shared Sub LegacyObjects(columns As String, ParamArray rows() As String)
        Legacy("CREATE TABLE Object (ID int, Typ int, Link1 int, Key1 varchar(100), Key2 varchar(100), Key3 varchar(100), " & columns & ")")
        For Each r In rows
            Legacy("INSERT INTO Object VALUES (" & r & ")")
        Next
    End Sub

    Public Shared Sub WriteText(name As String, ParamArray lines() As String)
        File.WriteAllLines(Path.Combine(TextFolder, name), lines)
    End Sub

    ' A TIFF of the given pages, each page white with its number of black pixels in the top row. libgdiplus
    ' writes one page a file, so ImageMagick joins the pages.
    Public Shared Sub WriteTiff(file As String, Optional pages As Integer = 1)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Dim names As New List(Of String)
        For p = 1 To pages
            Using b As New Drawing.Bitmap(40, 30)
                Using g = Drawing.Graphics.FromImage(b)
                    g.Clear(Drawing.Color.White)
                End Using
                For x = 0 To p - 1 : b.SetPixel(x, 0, Drawing.Color.Black) : Next
                names.Add(file & "." & p & ".tif")
                b.Save(names.Last(), Drawing.Imaging.ImageFormat.Tiff)
            End Using
        Next
        If pages = 1 Then IO.File.Move(names(0), file) : Return
        Process.Start("convert", String.Join(" ", names.Select(Function(n) """" & n & """")) & " """ & file & """").WaitForExit()
        names.ForEach(AddressOf IO.File.Delete)
    End Sub

    ' The program's main form, its controls as a user leaves them before a job.
    Public Shared Function Form() As TalneVio.frmMain
        Dim f = TalneVio.My.MyProject.Forms.frmMain
        If Not f.Visible Then f.Show() : Windows.Forms.Application.DoEvents()
        f.txtSrcImages.Text = Source
        f.radCopy.Checked = True : f.radCopySkip.Checked = False : f.radMove.Checked = False
        f.radAddDocs.Checked = True : f.radUpdateDocs.Checked = False
        f.chkConvertFromLog.Checked = False : f.chkDataTable.Checked = True : f.chkRelated.Checked = False
        f.cboDepartments.Text = "Recorder" : f.cboInstruments.Text = ""
        f.lstLog.Items.Clear()
        Return f
    End Function

    ' Picks the job in the list and presses the button; gives back what the form logged.
    Public Shared Function Run(job As String) As String
        Dim f = TalneVio.My.MyProject.Forms.frmMain
        f.cboConversion.SelectedItem = job
        Assert.Equal(job, f.cboConversion.Text)
        f.btnConvert.PerformClick()
        Dim log = String.Join(vbLf, f.lstLog.Items.Cast(Of Object))
        Assert.Contains(job & " done", log)
        Return log
    End Function
End Class
