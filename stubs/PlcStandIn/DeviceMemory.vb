' Stand-in for the PLCs (not a PLC): the device memory that the stand-in reads and writes.
' Every area is a set of points, 0 at start. A word is 16 points, bit k = first point + k:
' word n of a word area starts at point n * 16; a word of a bit area starts at the named point.

''' <summary>Points per area name, shared by every connection of one stand-in.</summary>
Public Class DeviceMemory
    Private ReadOnly points As New Dictionary(Of String, HashSet(Of Integer))

    Public Function GetBit(area As String, n As Integer) As Boolean
        SyncLock points
            Dim s As HashSet(Of Integer) = Nothing
            Return points.TryGetValue(area, s) AndAlso s.Contains(n)
        End SyncLock
    End Function

    Public Sub SetBit(area As String, n As Integer, value As Boolean)
        SyncLock points
            If Not points.ContainsKey(area) Then points(area) = New HashSet(Of Integer)
            If value Then points(area).Add(n) Else points(area).Remove(n)
        End SyncLock
    End Sub

    ''' <summary>The 16 points from first, bit k = first + k.</summary>
    Public Function GetWord(area As String, first As Integer) As Short
        Dim v As Integer = 0
        For k As Integer = 0 To 15
            If GetBit(area, first + k) Then v = v Or (1 << k)
        Next
        Return CShort(If(v > &H7FFF, v - &H10000, v))
    End Function

    Public Sub SetWord(area As String, first As Integer, value As Integer)
        For k As Integer = 0 To 15
            SetBit(area, first + k, ((value >> k) And 1) = 1)
        Next
    End Sub
End Class
