' Stand-in for the WindowsInput library, which no registry here serves: the members Form1 calls,
' sending the key chord to the X display with xdotool.
Namespace WindowsInput
    Public Class InputSimulator
        Public ReadOnly Property Keyboard As New KeyboardSimulator
    End Class

    Public Class KeyboardSimulator
        Public Function ModifiedKeyStroke(modifierKey As Native.VirtualKeyCode, keyCode As Native.VirtualKeyCode) As KeyboardSimulator
            System.Diagnostics.Process.Start("xdotool", "key " & KeyName(modifierKey) & "+" & KeyName(keyCode)).WaitForExit()
            ' Let a window of this program that has the focus handle the keys before the caller goes on.
            System.Windows.Forms.Application.DoEvents()
            Return Me
        End Function

        Private Shared Function KeyName(keyCode As Native.VirtualKeyCode) As String
            Return If(keyCode = Native.VirtualKeyCode.CONTROL, "ctrl", ChrW(keyCode).ToString().ToLower())
        End Function
    End Class
End Namespace

Namespace WindowsInput.Native
    Public Enum VirtualKeyCode
        CONTROL = &H11
        VK_V = &H56
    End Enum
End Namespace
