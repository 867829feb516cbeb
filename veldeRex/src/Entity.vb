''' <summary>
''' Holds one person's record as plain auto-properties; only Age is computed. Age takes the
''' calendar-year difference from Birthday to today and subtracts one if this year's birthday is
''' still ahead. The day is clamped to the month's length, so a leap-day birthday falls on the 28th
''' in other years. Example: born in June and checked in March, 24 becomes 23.
''' </summary>
Public Class Entity

    Public Property EntityID As Integer
    Public Property Name As String
    Public Property SSN As Long
    Public Property SSNString As String
    Public Property Location1 As String
    Public Property Location2 As String
    Public Property Location3 As String
    Public Property Location4 As String
    Public Property Birthday As DateTime
    Public ReadOnly Property Age As Integer
        Get
            Dim years As Integer
            years = Math.Abs(DateDiff(DateInterval.Year, _Birthday, Date.Today))

            Dim dt As New DateTime(Date.Today.Year, _Birthday.Month, Math.Min(_Birthday.Day, Date.DaysInMonth(Date.Today.Year, _Birthday.Month)))
            If dt > Date.Today Then
                years -= 1
            End If

            Return years
        End Get
    End Property
    Public Property Gender As String
    Public Property PrivilegeLevel As Integer
    Public Property Balance As Integer

End Class
