' Replacement of the CAPICOM COM library: a collection of certificates, counted from 1,
' with the search by subject and the dialog that lets the user pick one.

Public Class Certificates
    Private ReadOnly List As List(Of Certificate)

    Friend Sub New(ByVal Items As IEnumerable(Of Certificate))
        List = Items.ToList()
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Index As Integer) As Certificate
        Get
            Return List(Index - 1)
        End Get
    End Property

    ' The certificates whose subject holds the text, in any case.
    Public Function Find(ByVal FindType As CAPICOM_CERTIFICATE_FIND_TYPE, ByVal Criteria As Object, ByVal FindValidOnly As Boolean) As Certificates
        Return New Certificates(From C In List
                                Where C.SubjectName.IndexOf(CStr(Criteria), StringComparison.OrdinalIgnoreCase) >= 0 AndAlso (Not FindValidOnly OrElse C.IsValid.Result))
    End Function

    ' Lists the subjects in a dialog; gives the chosen certificates, none when the user cancels.
    Public Function [Select](ByVal Title As String, ByVal DisplayString As String, ByVal MultiSelect As Boolean) As Certificates
        Using Dialog As New Form With {.Text = Title, .StartPosition = FormStartPosition.CenterScreen, .MinimizeBox = False, .MaximizeBox = False}
            Dim Subjects As New ListBox With {.Dock = DockStyle.Fill, .SelectionMode = If(MultiSelect, SelectionMode.MultiExtended, SelectionMode.One)}
            Dim OK As New Button With {.Text = "确定", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
            Dim Cancel As New Button With {.Text = "取消", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.Cancel}
            Subjects.Items.AddRange(List.Select(Function(C) C.SubjectName).ToArray())
            If List.Count > 0 Then Subjects.SelectedIndex = 0
            Dialog.Controls.AddRange(New Control() {Subjects, OK, Cancel, New Label With {.Text = DisplayString, .Dock = DockStyle.Top}})
            Dialog.AcceptButton = OK
            Dialog.CancelButton = Cancel
            If Dialog.ShowDialog() <> DialogResult.OK Then Return New Certificates(New Certificate() {})
            Return New Certificates(From I As Integer In Subjects.SelectedIndices Select List(I))
        End Using
    End Function
End Class
