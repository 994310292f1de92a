''' <summary>
''' Month calendar: a header with the month and previous/next buttons over a 7-column grid of day boxes.
''' Each appointment's Subject is shown in the day box of its StartTime.
''' </summary>
Public Class MonthView
    ''' <summary>
    ''' Raised by DayBox_MouseDown on a double click, with StartDate set to the date that BuildDays
    ''' stored in the clicked day box's Tag.
    ''' </summary>
    Public Event DayBoxDoubleClicked(e As NewAppointmentEventArgs)
    ''' <summary>
    ''' Carries the AppointmentID that BuildDays stored in the appointment TextBlock's Tag.
    ''' </summary>
    Public Event AppointmentDblClicked(Appointment_Id As Integer)
    ''' <summary>
    ''' Raised only when the shown month really changes, after the grid has been rebuilt for the new
    ''' month.
    ''' </summary>
    Public Event DisplayMonthChanged(e As MonthChangedEventArgs)

    ''' <summary>
    ''' Always the first day of a month; it starts at the current month when the control is created.
    ''' </summary>
    Private _startDate As Date = New Date(Now.Year, Now.Month, 1)
    Private _appointments As New List(Of Appointment)

    Public Sub New()
        InitializeComponent()
        BuildDays()
    End Sub

    ''' <summary>First day of the displayed month; setting it moves to that month.</summary>
    Public Property DisplayStartDate As Date
        Get
            Return _startDate
        End Get
        Set(value As Date)
            ' Any day is reduced to the first of its month, so setting the 17th of the month
            ' already shown returns here without a rebuild or an event.
            Dim newStart As New Date(value.Year, value.Month, 1)
            If newStart = _startDate Then Return
            Dim e As New MonthChangedEventArgs
            e.OldDisplayStartDate = _startDate
            e.NewDisplayStartDate = newStart
            ' The old value is already saved in e, and BuildDays needs the new month in _startDate
            ' before it runs.
            _startDate = newStart
            BuildDays()
            RaiseEvent DisplayMonthChanged(e)
        End Set
    End Property

    Public Property MonthAppointments As List(Of Appointment)
        Get
            Return _appointments
        End Get
        Set(value As List(Of Appointment))
            ' Nothing becomes an empty list, so the loop in BuildDays never meets null. The list
            ' is kept as given, so later changes to it show only at the next set or month change.
            If value Is Nothing Then value = New List(Of Appointment)
            _appointments = value
            BuildDays()
        End Set
    End Property

    Private Sub BuildDays()
        tbmonth.Text = _startDate.ToString("yyyy년 M월")
        daygrid.Children.Clear()
        ' Day 1 is shifted to its weekday column, and Sunday is 0, so column 0 is Sunday; a month
        ' starting on a Wednesday leaves three empty cells before it.
        daygrid.FirstColumn = CInt(_startDate.DayOfWeek)
        For d As Integer = 1 To Date.DaysInMonth(_startDate.Year, _startDate.Month)
            Dim day As New Date(_startDate.Year, _startDate.Month, d)
            Dim sp As New StackPanel
            Dim tbday As New TextBlock With {.Text = d.ToString, .FontWeight = FontWeights.Bold}
            If day.DayOfWeek = DayOfWeek.Sunday Then tbday.Foreground = Brushes.Red
            If day.DayOfWeek = DayOfWeek.Saturday Then tbday.Foreground = Brushes.Blue
            sp.Children.Add(tbday)
            ' Every appointment is checked for every day. Only the date of StartTime counts, so an
            ' entry without a StartTime is never shown and EndTime plays no part.
            For Each apt As Appointment In _appointments
                If apt.StartTime.HasValue AndAlso apt.StartTime.Value.Date = day Then
                    Dim tbapt As New TextBlock With {.Text = apt.Subject, .Tag = apt.AppointmentID,
                        .FontSize = 11, .Foreground = Brushes.DarkGreen, .TextTrimming = TextTrimming.CharacterEllipsis}
                    AddHandler tbapt.MouseLeftButtonDown, AddressOf Appointment_MouseDown
                    sp.Children.Add(tbapt)
                End If
            Next
            Dim box As New Border With {.BorderBrush = Brushes.LightGray, .BorderThickness = New Thickness(0.5),
                .Padding = New Thickness(2), .Child = sp, .Tag = day}
            ' Now is read only when the grid is built, so the highlight stays on the old day past
            ' midnight until the next rebuild.
            If day = Now.Date Then
                box.Background = Brushes.LightYellow
            Else
                box.Background = Brushes.White
            End If
            AddHandler box.MouseLeftButtonDown, AddressOf DayBox_MouseDown
            daygrid.Children.Add(box)
        Next
    End Sub

    Private Sub DayBox_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If e.ClickCount = 2 Then
            Dim args As New NewAppointmentEventArgs
            args.StartDate = CType(sender, Border).Tag
            RaiseEvent DayBoxDoubleClicked(args)
            e.Handled = True
        End If
    End Sub

    Private Sub Appointment_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If e.ClickCount = 2 Then
            ' Setting Handled keeps the click from reaching the day box's handler, so
            ' double-clicking an appointment does not also raise DayBoxDoubleClicked.
            RaiseEvent AppointmentDblClicked(CInt(CType(sender, TextBlock).Tag))
            e.Handled = True
        End If
    End Sub

    Private Sub btprev_Click(sender As Object, e As RoutedEventArgs) Handles btprev.Click
        ' Going through the property normalises the date, rebuilds the grid and raises
        ' DisplayMonthChanged.
        DisplayStartDate = _startDate.AddMonths(-1)
    End Sub

    Private Sub btnext_Click(sender As Object, e As RoutedEventArgs) Handles btnext.Click
        DisplayStartDate = _startDate.AddMonths(1)
    End Sub
End Class
