' Maps a Boolean to one of two brushes for WPF data binding: an input equal to ValueToHighlight
' yields HighlightColor, and any other input yields DefaultColor. Binding back is not supported.
Imports System.Windows.Data
Public Class Converter_Boolean2Color_Reversed
    Implements IValueConverter


    ''' <summary>
    ''' Defaults to False, so unless set, a False or Nothing input gets HighlightColor.
    ''' </summary>
    Public Property ValueToHighlight As Boolean

    Public Property HighlightColor As System.Windows.Media.Brush

    Public Property DefaultColor As System.Windows.Media.Brush

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' CBool(Nothing) is False. A value that cannot convert, such as "abc", throws
        ' InvalidCastException. A value equal to ValueToHighlight returns HighlightColor.
        If CBool(value) = Me.ValueToHighlight Then
            Return Me.HighlightColor
            Else
            Return Me.DefaultColor
        End If

    End Function

    ''' <summary>
    ''' Only one-way binding works; a TwoWay binding that writes back throws here.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
End Class
