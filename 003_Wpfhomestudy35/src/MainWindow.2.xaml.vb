Imports System.Windows.Threading
Imports Wpfhomestudy35.clsUserLoginInfo

''' <summary>
''' Each field is Nothing when not supplied.
''' </summary>
Public Structure NewAppointmentEventArgs
    Public StartDate As Date?
    Public EndDate As Date?
    Public CandidateId As Integer?
    Public RequirementId As Integer?
End Structure
Public Structure MonthChangedEventArgs
    ''' <summary>
    ''' Unset fields hold Date.MinValue, since these dates aren't nullable.
    ''' </summary>
    Public OldDisplayStartDate As Date
    Public NewDisplayStartDate As Date
End Structure
