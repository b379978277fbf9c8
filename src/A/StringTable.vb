' Loads a byte table once from an embedded resource and reads length-prefixed UTF-16 strings out
' of it. The shared constructor fills Data before any GetString call. Callers pass byte offsets
' into that buffer.
Imports System.IO
Imports System.Text

Namespace A
Friend Class StringTable
    Friend Shared ReadOnly Data As Byte()
    Friend ReadOnly Count As Integer

#Region "Resource Loading"

    Shared Sub New()
        If Data Is Nothing Then
            Dim resourceName = "UHJpbnRFbmdpbmUk"
            Dim nameBytes = System.Convert.FromBase64String(resourceName)
            resourceName = Encoding.UTF8.GetString(nameBytes, 0, nameBytes.Length)
            Dim resourceStream As Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
            ' Data is set only here, so a missing resource or a failed decode leaves every later
            ' lookup without a table.
            Data = StringTableDecoder.Decode(&H61L, resourceStream)
        End If
    End Sub

    Public Sub New()
    End Sub

    Friend Shared Function GetString(index As Integer) As String
        Dim length As Integer = 0

        ' A clear high bit gives a one-byte length. Prefix bits 10 give a two-byte length and 11 a
        ' four-byte length; for example, bytes &H81 &H02 yield (1 << 8) Or 2 = 258.
        If (Data(index) And &H80) = 0 Then
            length = Data(index)
            index += 1
        ElseIf (Data(index) And &H40) = 0 Then
            length = (Data(index) And &H7F) << 8
            length = length Or Data(index + 1)
            index += 2
        Else
            length = (Data(index) And &H3F) << 24
            length = length Or (CInt(Data(index + 1)) << 16)
            length = length Or (CInt(Data(index + 2)) << 8)
            length = length Or Data(index + 3)
            index += 4
        End If

        If length < 1 Then Return String.Empty
        ' The length counts bytes, so 258 bytes decode to 129 UTF-16 characters.
        Dim text As String = Encoding.Unicode.GetString(Data, index, length)
        ' Interning makes repeated lookups of the same text return one shared instance.
        Return String.Intern(text)
    End Function

#End Region

End Class
End Namespace
