Imports System.Reflection

'The tests share the current folder, so they run one at a time
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs frmMain as the program does, on data1.low and data1.lib written to a new current folder,
''' and closes each message box it shows, keeping its title and text.
''' </summary>
Public NotInheritable Class EditorSession
    Implements IDisposable

    Public Shared ReadOnly ColorDataError As Color = Color.FromArgb(255, 255, 95, 95)

    Public ReadOnly Form As SFC_Editor.frmMain
    'Each message box shown, as "title: text"
    Public ReadOnly Messages As New List(Of String)

    Private ReadOnly sOldFolder As String
    Private ReadOnly sFolder As String
    Private ReadOnly tmrMessageBoxes As Timer

    Public Sub New(ByVal abData() As Byte, ByVal ParamArray asLibLines() As String)
        sOldFolder = Environment.CurrentDirectory
        sFolder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(sFolder)
        Environment.CurrentDirectory = sFolder
        File.WriteAllBytes("data1.low", abData)
        WriteLib(asLibLines)

        'A message box runs its own loop on this thread, where the timer still ticks
        tmrMessageBoxes = New Timer With {.Interval = 20}
        AddHandler tmrMessageBoxes.Tick, AddressOf CloseMessageBoxes
        tmrMessageBoxes.Start()

        Form = New SFC_Editor.frmMain()
        Try
            Form.Show()
        Catch
            'Leave no form, timer or folder behind for the next test
            Dispose()
            Throw
        End Try
        Application.DoEvents()
    End Sub

    Public Shared Sub WriteLib(ByVal ParamArray asLines() As String)
        File.WriteAllText("data1.lib", String.Join(vbCrLf, asLines))
    End Sub

    Public Shared Function Data() As Byte()
        Return File.ReadAllBytes("data1.low")
    End Function

    Private Sub CloseMessageBoxes(ByVal sender As Object, ByVal e As EventArgs)
        For Each frmOpen As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            If frmOpen.GetType().Name = "MessageBoxForm" Then
                Dim fiText As FieldInfo = frmOpen.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                Messages.Add(frmOpen.Text & ": " & CStr(fiText.GetValue(frmOpen)))
                frmOpen.Close()
            End If
        Next
    End Sub

    Public Function Find(Of T As Control)(ByVal sName As String) As T
        Return CType(Form.Controls.Find(sName, True)(0), T)
    End Function

    Public Sub Click(ByVal sButton As String)
        Find(Of Button)(sButton).PerformClick()
        Application.DoEvents()
    End Sub

    Public Function Pages() As TabPage()
        Return Find(Of TabControl)("TabControl1").TabPages.Cast(Of TabPage)().ToArray()
    End Function

    Public Function PageNames() As String()
        Return Pages().Select(Function(tpPage) tpPage.Text).ToArray()
    End Function

    'The boxes of the field whose info message is sInfo
    Public Function Boxes(ByVal sInfo As String) As TextBox()
        For Each tpPage As TabPage In Pages()
            For Each gbField As Control In tpPage.Controls
                If gbField.Text = " " & sInfo & " " Then Return gbField.Controls.Cast(Of TextBox)().ToArray()
            Next
        Next
        Return Nothing
    End Function

    Public Function Box(ByVal sInfo As String) As TextBox
        Return Boxes(sInfo)(0)
    End Function

    'Types the text into the box and leaves it; False when the form refuses it
    Public Function Enter(ByVal txtBox As TextBox, ByVal sText As String) As Boolean
        txtBox.Text = sText
        Return Form.ValidateChildren()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        tmrMessageBoxes.Stop()
        tmrMessageBoxes.Dispose()
        Form.Close()
        Form.Dispose()
        Environment.CurrentDirectory = sOldFolder
        Directory.Delete(sFolder, True)
    End Sub

End Class
