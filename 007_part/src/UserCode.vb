' Reports user idle time: Tick subtracts the tick count of the last keyboard or mouse input from
' the current tick count, giving milliseconds since that input.
Option Compare Text
Imports System.Runtime.InteropServices

Public Module UserCode
    <DllImport("user32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> Public Sub mouse_event(ByVal dwFlags As Int32, ByVal dx As Int32, ByVal dy As Int32, ByVal cButtons As Int32, ByVal dwExtraInfo As Int32)
    End Sub
    <DllImport("user32.dll", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> Public Function GetLastInputInfo(ByRef plii As LASTINPUTINFO) As Integer
    End Function
    <DllImport("kernel32", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> Public Function GetTickCount() As Integer
    End Function
    Public Structure LASTINPUTINFO
        Public cbSize As Integer
        Public dwTime As Integer
    End Structure
    Public Function Tick() As Double
        Dim lastInput As New LASTINPUTINFO
        ' The call requires cbSize set to the structure's size, here 8 bytes for two Integers.
        lastInput.cbSize = Len(lastInput)
        ' If the call fails, Tick is never assigned and returns its default, 0.
        If GetLastInputInfo(lastInput) Then
            Tick = GetTickCount - lastInput.dwTime
        End If
    End Function
End Module
