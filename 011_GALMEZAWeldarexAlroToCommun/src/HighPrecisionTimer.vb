' Measures elapsed time with the Windows performance counter through P/Invoke calls to kernel32.
' The constructor reads the counter frequency and measures the cost of one counter call.
' StartTimer and StopTimer record raw counts, and DurationInMillis turns their difference into
' milliseconds.
Imports System.Runtime.InteropServices
Imports System.ComponentModel

Public Class HighPrecisionTimer
    Dim startTime As Long
    Dim stopTime As Long
    Dim freq As Long
    Dim overhead As Long
    <DllImport("Kernel32.dll")> _
    Private Shared Function QueryPerformanceCounter(ByRef lpPerformanceCount As Long) As Boolean
    End Function
    <DllImport("Kernel32.dll")> _
    Private Shared Function QueryPerformanceFrequency(ByRef lpFrequency As Long) As Boolean
    End Function

    Public Sub New()
        startTime = 0
        stopTime = 0
        freq = 0
        overhead = 0
        ' Throws when the system reports no high-resolution counter, so a created timer always has
        ' a usable frequency.
        If Not QueryPerformanceFrequency(freq) Then Throw New Win32Exception("high precision timer not supported on this plateform")
        Dim l1, l2 As Long
        QueryPerformanceCounter(l1)
        QueryPerformanceCounter(l2)
        ' The ticks between two back-to-back counter reads are taken as the cost of one call and
        ' subtracted from every duration.
        overhead = l2 - l1
    End Sub

    Public Function StartTimer() As Long
        QueryPerformanceCounter(startTime)
        Return startTime
    End Function

    Public Function StopTimer() As Long
        QueryPerformanceCounter(stopTime)
        Return stopTime
    End Function

    Public ReadOnly Property DurationInMillis() As Double
        Get
            ' With freq 10,000,000, start 1,000, stop 26,000 and overhead 0, the result is 25,000
            ' / 10,000,000 * 1000 = 2.5 ms. StartTimer and StopTimer must both have been called,
            ' because with both counts at 0 the result is -overhead/freq*1000.
            Return CDbl(stopTime - startTime - overhead) / CDbl(freq) * 1000
        End Get
    End Property

    Public ReadOnly Property Frequency() As Long
        Get
            Return freq
        End Get
    End Property
End Class
