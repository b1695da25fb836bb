Namespace Calrevel.Loyalty.Support
    ''' <summary>
    ''' Marks a class that the host initializes before use, as LoyaltyRequest is.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class)> _
    Public Class RequiresInitializationAttribute
        Inherits Attribute
    End Class
End Namespace
