Imports System.Windows
Imports Wpfhomestudy35.ModBasic

Class Wincalendar
    ' To Store Appointments
    Private _myAppointmentsList As New List(Of Appointment)

    ' This event will be raised when the user double-clicks a day-box. These events will be raised 
    ' only if the MonthView's DayBoxDoubleClick Property is set to True.
    Private Sub DayBoxDoubleClicked_event(e As NewAppointmentEventArgs) Handles AptCalendar.DayBoxDoubleClicked
        MessageBox.Show("You double-clicked on day " + e.StartDate.Value.ToShortDateString(), "Calendar Event", MessageBoxButton.OK)
    End Sub

    ' This event will be raised when the user double-clicks an existing appointment.
    Private Sub AppointmentDblClicked(Appointment_Id As Integer) Handles AptCalendar.AppointmentDblClicked
        MessageBox.Show("You double-clicked on appointment with ID = " & Appointment_Id, "Calendar Event", MessageBoxButton.OK)
    End Sub

    ' This event will be raised when the DisplayMonth is changed using the Next/Previous Month Buttons
    ' or if it is changed populatically by setting the DisplayDate or DisplayStartDate properties of the MonthView.
    Private Sub DisplayMonthChanged(e As MonthChangedEventArgs) Handles AptCalendar.DisplayMonthChanged
        SetAppointments()
    End Sub

    Private Sub SetAppointments() ' Private Function to set appointment for a month
        ' Just a demo. The DataBinding should be done with the data from your database.
        AptCalendar.MonthAppointments = _myAppointmentsList.FindAll(Function(apt)
                                                                        Return apt.StartTime.HasValue AndAlso apt.StartTime.Value.Month = AptCalendar.DisplayStartDate.Month AndAlso apt.StartTime.Value.Year = AptCalendar.DisplayStartDate.Year
                                                                    End Function)
    End Sub
    Sub Sethw(sdate As Date, edate As Date)

        Dim i As Integer = edate.Subtract(sdate).TotalDays

        If i >= 0 Then
            For u = 0 To i
                Dim app2 As New Appointment With {
                    .AppointmentID = _myAppointmentsList.Count,
                    .StartTime = sdate.AddDays(u),
                    .EndTime = sdate.AddDays(u),
                    .Subject = "xz"
                }
                _myAppointmentsList.Add(app2)
            Next
            SetAppointments()
        End If

    End Sub

    Private Sub bttest_Click(sender As Object, e As RoutedEventArgs) Handles bttest.Click
        Sethw(Now, Now)
        MessageBox.Show(AptCalendar.DisplayStartDate.ToString)

    End Sub

End Class
