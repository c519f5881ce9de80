' Holds one patient record with debtor, practice and care-professional details, and turns two
' flags into Dutch "Ja"/"Nee" text for display. Blocked follows IsBlocked, and Contant follows
' IsSolvabel in reverse. The text properties ignore assignments and always re-derive from the
' flags.
Namespace Request
Public Class Patient_Geblokkeerd
    Public Property PracticeAgb As String
    Public Property BSN As String
    Public Property Card_Number As String
    Public Property MeldaVikNr As String
    Public Property Gender As String
    Public Property Geslacht As String
    Public Property Birthdate As String
    Public Property Initials As String
    Public Property FirstName As String
    Public Property Particle As String
    Public Property LastName As String
    Public Property PartnerName As String
    Public Property Debtor_Initials As String
    Public Property Debtor_LastName As String
    Public Property Address As String
    Public Property PostalCode As String
    Public Property City As String
    Public Property Country As String
    Public Property Aanschrijfnaam As String
    Public Property InformatieDatum As String
    Public Property PatientStatus As String
    Public Property EMail As String
    Public Property PhotoPath As String
    Public Property PatientNummer As String
    Public Property PatientNummerEnBsn As String
    Public Property DebiteurNummer As String
    Public Property TabCaption As String
    Public Property Token As String
    Public Property CareProfessional_ID As Integer
    Public Property Patient_ID As Integer
    Public Property Debtor_ID As Integer
    Public Property IsBlocked As Boolean
    Public Property Invoice_Terms_Of_Payment_ID As Integer
    Public Property CareProfessional_Initials As String
    Public Property CareProfessional_LastName As String
    Public Property CareProfessional_BigNumber As String
    Public Property CareProfessional_Specialty As String
    Public Property CurrentPractice_Name As String
    Public Property CurrentPractice_Email As String
    ''' <summary>
    ''' Shows "Ja" when IsBlocked is True and "Nee" otherwise; the setter discards its value.
    ''' </summary>
    Public Property Blocked As String
        Get
            Dim myBlocked As String = String.Empty
            If IsBlocked Then
                myBlocked = "Ja"
            Else
                myBlocked = "Nee"
            End If
            Return myBlocked
        End Get
        Set(ByVal value As String)
        End Set
    End Property
    ''' <summary>
    ''' Derived from _IsSolvabel, not _IsContant: a solvent patient gives "Nee" and a non-solvent
    ''' one gives "Ja". Setting IsContant therefore has no effect on this text.
    ''' </summary>
    Public Property Contant As String
        Get
            Dim myContant As String = String.Empty
            If _IsSolvabel Then
                myContant = "Nee"
            Else
                myContant = "Ja"
            End If
            Return myContant
        End Get
        Set(ByVal value As String)
        End Set
    End Property
    Private _IsContant As Boolean
    ''' <summary>
    ''' The backing field stores the negation of what was assigned, and the getter negates it again,
    ''' so setting True reads back True while _IsContant holds False.
    ''' </summary>
    Public Property IsContant As Boolean
        Get
            Return Not _IsContant
        End Get
        Set(ByVal Value As Boolean)
            _IsContant = Not Value
        End Set
    End Property
    Private _IsSolvabel As Boolean
    Public Property IsSolvabel As Boolean
        Get
            Return _IsSolvabel
        End Get
        Set(ByVal value As Boolean)
            _IsSolvabel = value
        End Set
    End Property

End Class
End Namespace
