' Holds two BitmapImage values, SelectDateCalendar and SelectDateArrow, for bindings to read; each
' setter only stores its value.
Imports System.ComponentModel
Imports System.Windows.Media.Imaging

Namespace Request
Public Class ImageStore
    Implements INotifyPropertyChanged
    Private _SelectDateCalendar As BitmapImage
    Private _SelectDateArrow As BitmapImage
    ''' <summary>
    ''' Each image is kept as assigned, and a binding sees a replacement only the next time it reads
    ''' the property.
    ''' </summary>
    Public Property SelectDateCalendar As BitmapImage
        Get
            Return _SelectDateCalendar
        End Get
        Set(ByVal value As BitmapImage)
            _SelectDateCalendar = value
        End Set
    End Property
    Public Property SelectDateArrow As BitmapImage
        Get
            Return _SelectDateArrow
        End Get
        Set(ByVal value As BitmapImage)
            _SelectDateArrow = value
        End Set
    End Property
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
End Namespace
