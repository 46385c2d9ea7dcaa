Imports System.IO
Imports System.Reflection
Imports DorvoVel
Imports System.Windows.Forms

Namespace DorvoVelTests

    ''' <summary>
    ''' Opens the editor's main form on a clip and an SRT the way the command line -f/-s does (the paths go into
    ''' its FileController before Load), in a fresh current directory (the auto-save file lives there), and
    ''' answers its message boxes.
    ''' </summary>
    Friend NotInheritable Class EditorScope
        Implements IDisposable

        Friend Const AutoSaveName As String = "~Auto Saved ElvaRia Subtitle Editor Data.srt"
        Friend ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "dv53f_" & Guid.NewGuid().ToString("N"))
        ''' <summary>Texts of the message boxes (Mono's MessageBoxForm) and About boxes closed so far, each with Answer.</summary>
        Friend ReadOnly Boxes As New List(Of String)
        Friend Answer As DialogResult
        Private ReadOnly _timer As New Timer() With {.Interval = 50}
        Friend ReadOnly Form As ElvaRiaSubtitleEditForm
        Private ReadOnly _cwd As String = Environment.CurrentDirectory

        Friend Sub New(srt As String, Optional autoSaved As String = Nothing, Optional answer As DialogResult = DialogResult.OK)
            Directory.CreateDirectory(Dir)
            Environment.CurrentDirectory = Dir
            System.IO.File.WriteAllText(Path.Combine(Dir, "a.srt"), srt)
            If autoSaved IsNot Nothing Then System.IO.File.WriteAllText(Path.Combine(Dir, AutoSaveName), autoSaved)
            Me.Answer = answer
            AddHandler _timer.Tick, Sub()
                                        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) (f.GetType().Name = "MessageBoxForm" OrElse TypeOf f Is frmAbout) AndAlso f.Visible).ToList()
                                            Dim text As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                            Boxes.Add(If(text Is Nothing, box.Text, CStr(text.GetValue(box))))
                                            box.DialogResult = Me.Answer
                                        Next
                                    End Sub
            _timer.Start()
            Form = New ElvaRiaSubtitleEditForm()
            Files.SourceVideoPath = PlayerTests.MakeClip(Dir)
            Files.SourceSubtitleFilePath = Path.Combine(Dir, "a.srt")
            Form.Show()
        End Sub

        Friend Shared Function Cues(ParamArray cue As String()) As String
            Dim text As String = ""
            For i As Integer = 0 To cue.Length - 1 Step 3
                text &= (i \ 3 + 1) & vbCrLf & cue(i) & " --> " & cue(i + 1) & vbCrLf & cue(i + 2) & vbCrLf & vbCrLf
            Next
            Return text
        End Function

        ''' <summary>A private field or WithEvents control of the form.</summary>
        Friend Function [Get](Of T)(name As String) As T
            Dim f As FieldInfo = GetType(ElvaRiaSubtitleEditForm).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance)
            If f IsNot Nothing Then Return CType(f.GetValue(Form), T)
            Return CType(GetType(ElvaRiaSubtitleEditForm).GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form), T)
        End Function

        Friend Function [Call](name As String, ParamArray args As Object()) As Object
            Return GetType(ElvaRiaSubtitleEditForm).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form, args)
        End Function

        Friend ReadOnly Property Files As FileController
            Get
                Return [Get](Of FileController)("ctrlFile")
            End Get
        End Property

        Friend ReadOnly Property Player As PlayerControl.CvPlayer
            Get
                Return [Get](Of PlayerControl.CvPlayer)("cntPlayer")
            End Get
        End Property

        Friend ReadOnly Property Data As CvSubtitleSet.CvSubtitleItemDataTable
            Get
                Return [Get](Of CvSubtitleSet)("dsSubtitle").CvSubtitleItem
            End Get
        End Property

        Friend Function Row(i As Integer) As CvSubtitleSet.CvSubtitleItemRow
            Return CType(Data.Rows(i), CvSubtitleSet.CvSubtitleItemRow)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Answer = DialogResult.No
            If Not Form.IsDisposed Then Form.Close()
            Form.Dispose()
            _timer.Dispose()
            Environment.CurrentDirectory = _cwd
            Directory.Delete(Dir, True)
        End Sub
    End Class

End Namespace
