Namespace Calrevel.Loyalty.Client
''' <summary>
''' Exception that keeps a numeric error code and its text apart from the combined Message, so
''' handlers can test ErrorNumber instead of parsing the formatted string.
''' </summary>
Public Class LoyaltyConnectorException
    Inherits Exception

    Private ReadOnly _errorNumber As Integer
    Private ReadOnly _errorMessage As String

    Public ReadOnly Property ErrorNumber() As Integer
        Get
            Return _errorNumber
        End Get
    End Property

    Public ReadOnly Property ErrorMessage() As String
        Get
            Return _errorMessage
        End Get
    End Property

    Public Sub New(ByVal errorNumber As Integer, ByVal errorMessage As String)
        ' Message reads "<number> - <message>", for example "-5002 - See logs for further
        ' details.".
        MyBase.New(String.Format("{0} - {1}", errorNumber, errorMessage))

        ' Both values are stored as passed, so ErrorMessage returns the text without the number
        ' prefix that Message carries.
        _errorNumber = errorNumber
        _errorMessage = errorMessage
    End Sub

End Class
End Namespace
