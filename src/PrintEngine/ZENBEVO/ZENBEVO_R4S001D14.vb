' Wraps a native printing library. PreparerContenu returns a handle that is then passed to
' ObtenirNombrePage, ImprimerTPF1U and LibererContenu. The public ImprimerTPF1U overload lends the
' native renderer the device context of a .NET Graphics object for one page.
Imports System.Runtime.InteropServices
Imports System.Drawing

Namespace PrintEngine.ZENBEVO
Public Class ZENBEVO_R4S001D14

    Private Declare Function StartPage Lib "gdi32.dll" (ByVal hdc As IntPtr) As Integer

    <DllImport("ZENBEVO_R4S001D14.dll")>
    Public Shared Function PreparerContenu(ByVal pContenuDec As String, ByVal uiTaille As UInteger, ByVal pFrancais As Boolean, ByVal pMR69 As Boolean) As IntPtr
    End Function

    ''' <summary>
    ''' Byte-array overload of the same native entry point, for content already held as bytes.
    ''' </summary>
    <DllImport("ZENBEVO_R4S001D14.dll")>
    Public Shared Function PreparerContenu(ByVal pContenuDec As Byte(), ByVal uiTaille As UInteger, ByVal pFrancais As Boolean, ByVal pMR69 As Boolean) As IntPtr
    End Function

    <DllImport("ZENBEVO_R4S001D14.dll")>
    Public Shared Sub LibererContenu(ByVal hHandle As IntPtr)
    End Sub

    <DllImport("ZENBEVO_R4S001D14.dll")>
    Public Shared Function ObtenirNombrePage(ByVal hHandle As IntPtr) As Short
    End Function

    ''' <summary>
    ''' Takes a raw device context; the public overload below differs only in taking a Graphics.
    ''' </summary>
    <DllImport("ZENBEVO_R4S001D14.dll")>
    Private Shared Function ImprimerTPF1U(ByVal iNoPage As Short, ByVal hdc As IntPtr, ByVal hHandle As IntPtr, ByVal iDPIX As Short, ByVal iDPIY As Short) As Short
    End Function

    Public Shared Function ImprimerTPF1U(ByVal iNoPage As Short, ByVal g As Graphics, ByVal hHandle As IntPtr, ByVal iDPIX As Short, ByVal iDPIY As Short) As Short

        ' GetHdc locks the Graphics, so ReleaseHdc must run before g is drawn on again.
        Dim hdc As IntPtr = g.GetHdc
        Dim iRes As Integer = ImprimerTPF1U(iNoPage, hdc, hHandle, iDPIX, iDPIY)
        ' The StartPage result is ignored.
        StartPage(hdc)
        g.ReleaseHdc(hdc)

        Return iRes
    End Function

    Public Shared Function InterpreterErreur(ByVal iRes As Integer) As String
        Dim sMessage As String

        Select Case iRes
            Case 0
                sMessage = ""
            Case 1
                sMessage = ""
            Case 3
                sMessage = ""
            Case 100
                sMessage = ""
            Case 101
                sMessage = ""
            Case 200
                sMessage = ""
            Case Else
                ' Any code not listed above yields a message ending in the code itself, so 42 ends
                ' in "42".
                sMessage = "" & CStr(iRes)
        End Select

        Return sMessage
    End Function

End Class
End Namespace
