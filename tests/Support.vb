Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports melralin.solutions.globals

' The tests share the program's connection, the working folder and the message loop.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>What the tests need around the program: answered message boxes, a working folder and
''' the SQL Server stand-in on a port of their own.</summary>
Module Support

    ''' <summary>Runs action, answering each message box it shows; returns the boxes' texts.</summary>
    Function AnswerMessageBoxes(ByVal answer As DialogResult, ByVal action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim answered As New HashSet(Of Form)
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick,
                Sub()
                    For Each box As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                        If box.GetType().Name = "MessageBoxForm" AndAlso answered.Add(box) Then
                            texts.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                            box.DialogResult = answer
                        End If
                    Next
                End Sub
            timer.Start()
            action()
        End Using
        Return texts
    End Function

    ''' <summary>A new empty folder, made the working folder, where the seeded save path lies.</summary>
    Function NewWorkFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Environment.CurrentDirectory = folder
        Return folder
    End Function

    Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>Points the program's connection at a server on 127.0.0.1 at port.</summary>
    Sub ConnectTo(ByVal port As Integer)
        gDBConnection1 = New SqlConnection("Data Source=127.0.0.1," & port & ";Initial Catalog=chirowrite;User ID=sa;Password=x;Encrypt=false;Pooling=false;Connect Timeout=5")
    End Sub

End Module

''' <summary>The SQL Server stand-in from stubs/, seeded by its own seed.sql or by seedScript,
''' started on a free port that the program's connection then points at.</summary>
Class SqlServerStandIn
    Implements IDisposable

    Private ReadOnly server As Process

    Sub New(Optional ByVal seedScript As String = "")
        Dim port As Integer = FreePort()
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServerStandIn.exe")
        server = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & port & " " & seedScript) With {.UseShellExecute = False})
        Dim deadline As Date = Now.AddSeconds(20)
        Do
            Try
                Using probe As New TcpClient("127.0.0.1", port)
                End Using
                Exit Do
            Catch ex As SocketException
                If Now > deadline Then Throw
                Threading.Thread.Sleep(100)
            End Try
        Loop
        ConnectTo(port)
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
        server.WaitForExit()
    End Sub

End Class
