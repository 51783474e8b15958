Imports System.Runtime.InteropServices

Module Module1

    ''' <summary>One key event for SendKeyInput: kCode is the virtual key code, kFrg 0 presses it and 1 releases it.</summary>
    Public Structure keyEvents
        Public kCode As Integer
        Public kFrg As Integer
    End Structure

    Private Const KEYEVENTF_KEYUP As Integer = 2

    Private Declare Sub keybd_event Lib "user32" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As Integer)

    ''' <summary>Sends the key events, in order, to the window that has the focus.</summary>
    Public Sub SendKeyInput(ByVal keys() As keyEvents)
        For Each key As keyEvents In keys
            keybd_event(CByte(key.kCode), 0, If(key.kFrg = 1, KEYEVENTF_KEYUP, 0), 0)
        Next
    End Sub

    ''' <summary>Waits the given milliseconds while the form goes on handling its messages, timers and browser events.</summary>
    Public Sub SleepDoEvents(ByVal milliseconds As Integer)
        Dim until As Date = Now.AddMilliseconds(milliseconds)
        Do While Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

End Module
