''' <summary>
''' Drives the conversion from a form. On load it fills the department and instrument lists from the
''' destination. Convert runs the chosen job with freshly opened connections and writes progress
''' lines to lstLog. Every connection opened through OpenConnection is remembered in openConnections
''' and closed once the job ends, whether it succeeded or failed.
''' </summary>
Public Class frmMain

    ''' <summary>
    ''' Holds connections of mixed types (OLE DB, ODBC, SqlClient) as Object, so the Open and Close
    ''' calls on them are late-bound.
    ''' </summary>
    Private ReadOnly openConnections As New List(Of Object)

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Selects the first conversion so the list never starts blank.
        cboConversion.SelectedIndex = 0
        Try
            Using con As New SqlClient.SqlConnection(Setting("Destination"))
                con.Open()
                FillList(cboDepartments, con, "SELECT Name FROM Departments ORDER BY Name")
                FillList(cboInstruments, con, "SELECT Name FROM Instruments ORDER BY Name")
            End Using
            ' Recorder becomes the default department only when the destination lists it.
            If cboDepartments.Items.Contains("Recorder") Then cboDepartments.Text = "Recorder"
        Catch ex As Exception
            WriteLogEntry("Could not read departments and instruments from the destination: " & ex.Message)
        End Try
    End Sub

    Public Sub WriteLogEntry(text As String)
        lstLog.Items.Add(text)
        ' Scrolls the list so the newest entry is always in view.
        lstLog.TopIndex = lstLog.Items.Count - 1
    End Sub

    Private Sub btnConvert_Click(sender As Object, e As EventArgs) Handles btnConvert.Click
        Dim job As String = cboConversion.Text
        ' Disabled until Finally, so the button can't start a second job while one runs.
        btnConvert.Enabled = False
        Try
            Select Case job
                ' Arguments open left to right, so the source is already open and tracked when the
                ' destination opens. If the destination then fails, Finally still closes the
                ' source.
                Case "Instruments" : ConvertInstruments(OpenSource(), OpenDestination())
                Case "Subdivisions" : ConvertSubdivisions(OpenSource(), OpenDestination())
                Case "Customers" : ConvertCustomers(OpenSource(), OpenDestination())
                Case "Book Vault" : ConvertBookVault(OpenSource(), OpenDestination())
                Case "Historical Index" : ConvertHistoricalIndex(OpenSource(), OpenDestination())
                Case "Birth" : ConvertBirth(OpenText(), OpenDestination())
                Case "Death" : ConvertDeath(OpenText(), OpenDestination())
                Case "Birth and Death" : ConvertBirthAndDeath(OpenText(), OpenDestination())
                Case "Consideration" : UpdateDocConsideration(OpenSource(), OpenDestination())
                Case "Documents" : ConvertDocuments(OpenSource(), OpenText(), OpenDestination())
                Case "School Records" : ConvertSchoolRecords(OpenSource(), OpenDestination())
                Case "Plat Maps" : ConvertPlatMaps(OpenSource(), OpenDestination())
                Case "Plat Parties" : UpdatePlatMaps(OpenSource(), OpenDestination())
                Case "Vitals" : ConvertVitals(OpenSource(), OpenDestination())
                Case "Parties" : ConvertParties(OpenSource(), OpenDestination())
                Case "Legals" : ConvertLegals(OpenSource(), OpenDestination())
                Case "Marriage Licenses" : ConvertMarriageLicenses(OpenText(), OpenDestination())
                Case "Images" : ConvertImages(OpenDestinationAsSource(), OpenDestination())
                Case "Alpha-Page Images" : ConvertImagesForAlphaPages(OpenDestinationAsSource(), OpenDestination())
                Case "Image Data File" : CreateImageDataFile()
                Case "Extra Pages From File" : ConvertImagesFromFile(OpenText(), OpenDestination())
            End Select
            ' A job name no Case matches runs nothing yet still reports done.
            WriteLogEntry(job & " done")
        Catch ex As Exception
            WriteLogEntry(job & " failed: " & ex.Message)
        Finally
            ' Runs after success or failure alike; the list is then cleared so the next job starts
            ' empty.
            For Each con In openConnections
                con.Close()
            Next
            openConnections.Clear()
            btnConvert.Enabled = True
        End Try
    End Sub

    Private Function OpenSource() As OleDb.OleDbConnection
        Return OpenConnection(New OleDb.OleDbConnection(Setting("Source")))
    End Function

    ' The image routines read Documents and DocInstruments through OLE DB, from the destination.
    Private Function OpenDestinationAsSource() As OleDb.OleDbConnection
        ' Reuses the Destination connection string for OLE DB by putting the SQLOLEDB provider in
        ' front of it.
        Return OpenConnection(New OleDb.OleDbConnection("Provider=SQLOLEDB;" & Setting("Destination")))
    End Function

    Private Function OpenText() As Odbc.OdbcConnection
        Return OpenConnection(New Odbc.OdbcConnection(Setting("Text")))
    End Function

    Private Function OpenDestination() As SqlClient.SqlConnection
        Return OpenConnection(New SqlClient.SqlConnection(Setting("Destination")))
    End Function

    Private Function OpenConnection(con As Object) As Object
        ' Open comes before Add, so a connection that fails to open is never tracked or closed.
        con.Open()
        openConnections.Add(con)
        Return con
    End Function

    Private Shared Function Setting(name As String) As String
        ' Reads a named entry from the connectionStrings section of the application configuration.
        Return System.Configuration.ConfigurationManager.ConnectionStrings(name).ConnectionString
    End Function

    Private Shared Sub FillList(list As ComboBox, con As SqlClient.SqlConnection, sql As String)
        Using dr = New SqlClient.SqlCommand(sql, con).ExecuteReader()
            Do While dr.Read()
                ' Concatenating with "" turns a DBNull name into an empty item instead of failing.
                list.Items.Add(dr(0) & "")
            Loop
        End Using
    End Sub

End Class
