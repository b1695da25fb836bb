' Sends a CalrevelLoyaltyMsg through the connector and prints the answer.
' Run: mono Example.exe "<settings>" <request-file>
Imports System.IO
Imports Calrevel.Loyalty.Client
Imports visLOYALVISTA

Module Example

    Function Main(ByVal args() As String) As Integer
        Dim oConnector As ILoyaltyConnector = New LoyaltyRequest(args(0))
        Try
            Console.WriteLine(oConnector.Invoke(File.ReadAllText(args(1))))
            Return 0
        Catch ex As LoyaltyConnectorException
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

End Module
