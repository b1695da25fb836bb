Namespace Calrevel.Loyalty.Client
    ''' <summary>
    ''' Provides access to the loyalty system
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface ILoyaltyConnector
        ''' <summary>
        ''' Attempt to call into the loyalty system.
        ''' </summary>
        ''' <param name="requestXml">String containing the XML document that is sent to the loyalty system.</param>
        ''' <returns>An XML document.</returns>
        ''' <remarks>This is a chunky interface to send an XML document of mixed content to an XML document of mixed content.</remarks>
        Function Invoke(ByVal requestXml As String) As String
    End Interface

End Namespace
