' Shows an O mark, an X mark or neither, based on a numeric Value. The control also exposes its
' question-number label as Text.
Imports System.Windows.Controls

Public Class ucox

    ''' <summary>
    ''' Each ucox keeps its own Value.
    ''' </summary>
    Public ValueProperty As Integer
    '// CLR属性包装
    Public Property Value As Decimal
        Get
            Return ValueProperty
        End Get
        Set(value As Decimal)
            ' A value of 1 shows O, 2 shows X, and anything else hides both.
            Select Case value
                Case 1
                    imgO.Visibility = System.Windows.Visibility.Visible
                    imgX.Visibility = System.Windows.Visibility.Collapsed
                Case 2
                    imgO.Visibility = System.Windows.Visibility.Collapsed
                    imgX.Visibility = System.Windows.Visibility.Visible
                Case Else
                    imgO.Visibility = System.Windows.Visibility.Collapsed
                    imgX.Visibility = System.Windows.Visibility.Collapsed
            End Select
            ' ValueProperty is an Integer, so a fractional Decimal is rounded when it is stored.
            ValueProperty = value
        End Set
    End Property
    ' CLR属性包装
    Public Property Text As String
        Get
            ' Text has no backing field and reads and writes the tbqnum label directly.
            Return tbqnum.Text
        End Get
        Set(value As String)
            tbqnum.Text = value
        End Set
    End Property

End Class
