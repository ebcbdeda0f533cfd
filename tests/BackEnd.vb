Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' All tests share Module1's state, so they run one at a time in this collection.
''' </summary>
<CollectionDefinition("Back end")>
Public Class BackEndCollection
    Implements ICollectionFixture(Of BackEnd)
End Class

''' <summary>
''' What the tests run against: the broker API stand-in in its own process, on its sample data,
''' gblTKDirectory in a new folder, and MainForm shown, as the program shows it, after cttk.ini
''' there got the stand-in's sample settings.
''' </summary>
Public Class BackEnd
    Implements IDisposable

    Public Const Port As Integer = 18080
    Public Shared ReadOnly OutputDirectory As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Form As MainForm
    ReadOnly broker As Process

    Public Sub New()
        Dim start As New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}""", IO.Path.Combine(OutputDirectory, "BrokerApi.exe"), Port, IO.Path.Combine(OutputDirectory, "data.xml")))
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        broker = Process.Start(start)
        broker.StandardOutput.ReadLine()
        gblTKDirectory = IO.Path.Combine(IO.Path.GetTempPath(), "backend-" & Guid.NewGuid.ToString("N"), "Logs", "TK")
        ResetSettings()
        Form = Global.ETradeAPI1.My.MyProject.Forms.MainForm
        Form.Show()
    End Sub

    ''' <summary>
    ''' cttk.ini as the stand-in's sample has it, pointed at the stand-in's port, and nothing else.
    ''' </summary>
    Public Sub ResetSettings()
        If IO.Directory.Exists(gblTKDirectory) Then
            IO.Directory.Delete(gblTKDirectory, True)
        End If
        IO.Directory.CreateDirectory(gblTKDirectory)
        IO.File.WriteAllText(TKFile("cttk.ini"), IO.File.ReadAllText(IO.Path.Combine(OutputDirectory, "cttk.ini")).Replace(":8080/", ":" & Port & "/"))
    End Sub

    Public Shared Function TKFile(ByVal name As String) As String
        Return IO.Path.Combine(gblTKDirectory, name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        broker.Kill()
    End Sub
End Class
