' Berichten and Berichten_Archief each hold an ObservableCollection of Bericht, BerichtKenmerk
' pairs a message number with its ID string, and Bericht_Attachment pairs an attachment with its
' content.
Namespace Request
Public Class Berichten
    Private _Bericht As ObjectModel.ObservableCollection(Of Bericht)
    Public Property Bericht() As ObjectModel.ObservableCollection(Of Bericht)
        Get
            Return _Bericht
        End Get
        Set(ByVal value As ObjectModel.ObservableCollection(Of Bericht))
            _Bericht = value
        End Set
    End Property
End Class

''' <summary>
''' Identical in shape to Berichten but a distinct type, so code can tell the two lists apart by
''' type.
''' </summary>
Public Class Berichten_Archief
    Private _Bericht As ObjectModel.ObservableCollection(Of Bericht)
    Public Property Bericht() As ObjectModel.ObservableCollection(Of Bericht)
        Get
            Return _Bericht
        End Get
        Set(ByVal value As ObjectModel.ObservableCollection(Of Bericht))
            _Bericht = value
        End Set
    End Property
End Class

Public Class BerichtKenmerk
    Public BerichtNummer As Integer
    Public BerichtID As String
    Public Sub New(ByVal intBerichtNummer As Integer, ByVal strBerichtID As String)
        Me.BerichtNummer = intBerichtNummer
        Me.BerichtID = strBerichtID
    End Sub
    ''' <summary>
    ''' Number, then " - ", then ID: 12 and "A1" give "12 - A1", and a Nothing ID leaves "12 - ".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.BerichtNummer.ToString & " - " & Me.BerichtID
    End Function

End Class

Public Class Bericht_Attachment
    Private _Attachment As String
    Private _Content As String
    Public Property Attachment As String
        Get
            Return _Attachment
        End Get
        Set(ByVal value As String)
            _Attachment = value
        End Set
    End Property
    Public Property Content As String
        Get
            Return _Content
        End Get
        Set(ByVal value As String)
            _Content = value
        End Set
    End Property

End Class
End Namespace
