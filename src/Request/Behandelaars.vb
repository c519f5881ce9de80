' Behandelaar is a bindable practitioner record holding operator and declarant IDs, names,
' professions, Agb codes, mail settings and an image, and Behandelaars wraps an
' ObservableCollection of them. Most properties just store and return a backing field. Only
' setting Operator_ID raises PropertyChanged, for ZorgMail and Hosted_Mail_Key, so bindings on
' those two refresh when the operator changes. FormattedOperatorDetails is rebuilt from three
' other properties on every read.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media.Imaging

Namespace Request
Public Class Behandelaar
    Implements INotifyPropertyChanged

    Private _Operator_ID As Integer
    ''' <summary>
    ''' Auto-implemented properties like this one raise no change notification.
    ''' </summary>
    Public Property Declarant_ID As Integer
    Public Property Profession_ID As Integer
    Public Property InvoicePrivateOnOperator_ID As Integer
    Private _ZorgMail As String
    Private _Hosted_Mail_Key As String
    Private _Profession As String
    Private _DeclarantProfession As String
    Private _OperatorFirstAndLastName As String
    Private _DeclarantFirstAndLastName As String
    Private _AgbOperator As String
    Private _AgbDeclarant As String
    Private _AgbPraktijkOperator As String
    Private _AgbPraktijkDeclarant As String
    Private _CurrentImage As BitmapImage
    Public Property ZorgMail As String
        Get
            Return _ZorgMail
        End Get
        Set(ByVal value As String)
            _ZorgMail = value
        End Set
    End Property
    Public Property Hosted_Mail_Key As String
        Get
            Return _Hosted_Mail_Key
        End Get
        Set(ByVal value As String)
            _Hosted_Mail_Key = value
        End Set
    End Property

    Public Property Profession As String
        Get
            Return _Profession
        End Get
        Set(ByVal value As String)
            _Profession = value
        End Set
    End Property
    Public Property DeclarantProfession As String
        Get
            Return _DeclarantProfession
        End Get
        Set(ByVal value As String)
            _DeclarantProfession = value
        End Set
    End Property
    Public Property OperatorFirstAndLastName As String
        Get
            Return _OperatorFirstAndLastName
        End Get
        Set(ByVal value As String)
            _OperatorFirstAndLastName = value
        End Set
    End Property
    Public Property DeclarantFirstAndLastName As String
        Get
            Return _DeclarantFirstAndLastName
        End Get
        Set(ByVal value As String)
            _DeclarantFirstAndLastName = value
        End Set
    End Property
    Public Property AgbOperator As String
        Get
            Return _AgbOperator
        End Get
        Set(ByVal value As String)
            _AgbOperator = value
        End Set
    End Property
    Public Property AgbDeclarant As String
        Get
            Return _AgbDeclarant
        End Get
        Set(ByVal value As String)
            _AgbDeclarant = value
        End Set
    End Property
    Public Property AgbPraktijkOperator As String
        Get
            Return _AgbPraktijkOperator
        End Get
        Set(ByVal value As String)
            _AgbPraktijkOperator = value
        End Set
    End Property
    Public Property AgbPraktijkDeclarant As String
        Get
            Return _AgbPraktijkDeclarant
        End Get
        Set(ByVal value As String)
            _AgbPraktijkDeclarant = value
        End Set
    End Property
    Public Property CurrentImage As BitmapImage
        Get
            Return _CurrentImage
        End Get
        Set(ByVal value As BitmapImage)
            _CurrentImage = value
        End Set
    End Property
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Example: Operator_ID 7, OperatorFirstAndLastName "Name" and Profession "Role" give "07
    ''' Name,Role"; "00 " pads to two digits and adds the space, while 123 keeps all three digits.
    ''' The setter ignores its value, so assigning changes nothing.
    ''' </summary>
    Public Property FormattedOperatorDetails As String
        Get
            Return Format(Operator_ID, "00 ") & OperatorFirstAndLastName & "," & Profession
        End Get
        Set(value As String)
        End Set
    End Property
    ''' <summary>
    ''' Any assignment, even of the current value, raises PropertyChanged for ZorgMail and
    ''' Hosted_Mail_Key, but not for Operator_ID or FormattedOperatorDetails.
    ''' </summary>
    Public Property Operator_ID() As Integer
        Get
            Return _Operator_ID
        End Get
        Set(ByVal value As Integer)
            _Operator_ID = value
            OnPropertyChanged("ZorgMail")
            OnPropertyChanged("Hosted_Mail_Key")
        End Set
    End Property
    ''' <summary>
    ''' An exception thrown by any PropertyChanged handler is caught here and shown in an
    ''' informational message box instead of reaching the setter's caller; with no handler attached,
    ''' RaiseEvent does nothing.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(ByVal propName As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        Catch ex As Exception
            MessageBox.Show("MainViewModel: OnPropertyChanged:: " & Environment.NewLine & Environment.NewLine & ex.Message, ApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        End Try
    End Sub
End Class

''' <summary>
''' Holds the practitioner list; it stays Nothing until a collection is assigned.
''' </summary>
Public Class Behandelaars
    Private _Behandelaars As ObjectModel.ObservableCollection(Of Behandelaar)
    ''' <summary>
    ''' Returns the collection object that was assigned, so adding or removing items on it raises
    ''' the collection's own change events to any bound list.
    ''' </summary>
    Public Property Behandelaar() As ObjectModel.ObservableCollection(Of Behandelaar)
        Get
            Return _Behandelaars
        End Get
        Set(ByVal value As ObjectModel.ObservableCollection(Of Behandelaar))
            _Behandelaars = value
        End Set
    End Property
End Class
End Namespace
