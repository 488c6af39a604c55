Imports System.Runtime.InteropServices

''' <summary>
''' Measures time since the last keyboard or mouse input in the current session, via
''' GetLastInputInfo.
''' </summary>
Public Class clsIdleTime
    Public ReadOnly Property IdleSeconds As Integer
        Get
            Try
                Dim LastInput As New LASTINPUTINFO
                ' cbSize must be set before the call, or GetLastInputInfo fails and this returns
                ' 0.
                LastInput.cbSize = Marshal.SizeOf(LastInput)

                If GetLastInputInfo(LastInput) Then
                    ' Both values are milliseconds since boot, and wrap together, so the difference
                    ' is taken modulo 2^32. The Double result is rounded to
                    ' Integer with banker's rounding, e.g. 90,500 ms gives 90.5 and then 90.
                    Return ((CLng(Environment.TickCount) - LastInput.dwTime) And &HFFFFFFFFL) / 1000.0
                Else
                    Return 0
                End If
            Catch
                Return 0
            End Try
        End Get
    End Property

    Public ReadOnly Property IdleMinutes As Integer
        Get
            Try
                Dim LastInput As New LASTINPUTINFO
                LastInput.cbSize = Marshal.SizeOf(LastInput)

                If GetLastInputInfo(LastInput) Then
                    ' For example, 90,000 ms gives 1.5 minutes, which rounds to 2.
                    Return ((CLng(Environment.TickCount) - LastInput.dwTime) And &HFFFFFFFFL) / 1000.0 / 60.0
                Else
                    Return 0
                End If
            Catch
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Sequential layout keeps the field order the native structure expects: size first, then tick
    ''' count.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure LASTINPUTINFO
        Public cbSize As Integer
        Public dwTime As Integer
    End Structure

    Private Declare Function GetLastInputInfo Lib "User32.dll" (ByRef lastInput As LASTINPUTINFO) As Boolean

End Class
