''' <summary>
''' One calendar entry shown by MonthView in the day box of its StartTime.
''' </summary>
Public Class Appointment
    Public Property AppointmentID As Integer
    Public Property StartTime As Date?
    Public Property EndTime As Date?
    Public Property Subject As String = ""
End Class
