Imports System.IO.Compression
Imports System.Reflection

''' <summary>The program as a user runs it: its start and Form1's button (jobs 1 and 2).</summary>
Public Class ProgramTests

    <Fact>
    Sub StartMakesForm1WithItsButtonTheMainWindow()
        ' The application class is not public, so it is looked up by name and created with its
        ' nonpublic constructor allowed.
        Dim appType As Type = GetType(Form1).Assembly.GetType("melralin.solutions.chirowrite.qrdabuilder.My.MyApplication")
        Dim app As Object = Activator.CreateInstance(appType, True)
        ' OnCreateMainForm sets MainForm, as at startup, without running the message loop.
        appType.GetMethod("OnCreateMainForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(app, Nothing)
        Dim main As Form = CType(appType.GetProperty("MainForm", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(app), Form)
        Assert.IsType(Of Form1)(main)
        Assert.IsType(Of Button)(main.Controls("Button1"))
    End Sub

    ''' <summary>
    ''' Shows a new Form1, clicks Button1 and answers every message box with answer; the form is
    ''' disposed afterwards.
    ''' </summary>
    Private Shared Function ClickCreate(ByVal answer As DialogResult) As List(Of String)
        Using form As New Form1()
            form.Show()
            Return AnswerMessageBoxes(answer, Sub() CType(form.Controls("Button1"), Button).PerformClick())
        End Using
    End Function

    <Fact>
    Sub CreateButtonAnsweredNoWritesNothingAndYesWritesTheZip()
        Dim folder As String = NewWorkFolder()
        Using New SqlServerStandIn()
            ' Answering No ends the click after the confirmation box, and the folder stays empty.
            Dim texts As List(Of String) = ClickCreate(DialogResult.No)
            Assert.Equal({"Are you sure you would like to create a QDA Document?"}, texts)
            Assert.Empty(Directory.GetFileSystemEntries(folder))

            Dim compressed As String = Path.Combine(folder, "qrda_output", "compressed")
            Directory.CreateDirectory(compressed)
            ' A leftover file in the output folder; after Yes the zip is the only file there, so
            ' it must be gone.
            File.WriteAllText(Path.Combine(compressed, "earlier.xml"), "<old/>")
            Assert.Single(ClickCreate(DialogResult.Yes))
            Dim zip As String = Assert.Single(Directory.GetFiles(compressed))
            Assert.Matches("qrda1_.*\.zip$", zip)
            Using archive As ZipArchive = ZipFile.OpenRead(zip)
                ' With the default seed the archive holds no entries.
                Assert.Empty(archive.Entries)
            End Using
        End Using
    End Sub

    <Fact>
    Sub CreateButtonReportsAMissingSavePathOrDatabaseAndWritesNothing()
        Dim folder As String = NewWorkFolder()
        Dim seed As String = Path.Combine(folder, "empty.sql")
        ' The table exists but has no rows, so no save path is found.
        File.WriteAllText(seed, "CREATE TABLE mu_setup (ccr_path NVARCHAR(260));")
        Using New SqlServerStandIn(seed)
            Assert.Equal("Please setup the QRDA save path before proceeding", ClickCreate(DialogResult.Yes).Last())
        End Using
        ' Nothing listens on a port just freed, so the connection fails.
        ConnectTo(FreePort())
        Assert.Equal("Failed to retrieve QRDA save path. Error 6998", ClickCreate(DialogResult.Yes).Last())
        ' Only the seed file remains, so neither failure wrote anything.
        Assert.Equal({seed}, Directory.GetFileSystemEntries(folder))
    End Sub

End Class
