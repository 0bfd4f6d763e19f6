Imports System.IO
Imports Xunit

''' <summary>
''' The program keeps its settings in one machine-wide file, and its forms share one display, so
''' these tests run one at a time, and the file is put back as it was (or removed) when they end.
''' </summary>
<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramCollection), IDisposable

    Private ReadOnly mSaved As Byte() = If(File.Exists(ConfigFile), File.ReadAllBytes(ConfigFile), Nothing)

    Public Sub Dispose() Implements IDisposable.Dispose
        If mSaved Is Nothing Then File.Delete(ConfigFile) Else File.WriteAllBytes(ConfigFile, mSaved)
    End Sub
End Class

Friend Module Helpers
    Friend ReadOnly ConfigFile As String = Path.Combine(Globals.GetAppDataFolder(), "Configuration.xml")

    ''' <summary>
    ''' Runs the form's messages until the condition holds or ten seconds pass.
    ''' </summary>
    Friend Function PumpUntil(condition As Func(Of Boolean)) As Boolean
        Dim deadline As Date = Now.AddSeconds(10)
        Do Until condition() OrElse Now > deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return condition()
    End Function

    ''' <summary>
    ''' Runs body while answer is handed each form that opens, once, and gives the names of their
    ''' types in the order they opened.
    ''' </summary>
    Friend Function WithDialogs(answer As Action(Of Form), body As Action) As List(Of String)
        Dim seen As New List(Of Form)(Application.OpenForms.Cast(Of Form))
        Dim opened As New List(Of String)
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Visible AndAlso Not seen.Contains(x)).ToList()
                                           seen.Add(f)
                                           opened.Add(f.GetType().Name)
                                           answer(f)
                                       Next
                                   End Sub
            timer.Start()
            body()
        End Using
        Return opened
    End Function

    Friend Function ButtonOf(f As Form, text As String) As Button
        Return AllControls(f).OfType(Of Button).First(Function(b) b.Text = text)
    End Function

    Friend Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function
End Module
