' Stand-in for the maker's marker attribute Calrevel.Loyalty.Support.RequiresInitializationAttribute,
' set on connector classes that need initialising.
Namespace Calrevel.Loyalty.Support
    <AttributeUsage(AttributeTargets.Class)>
    Public Class RequiresInitializationAttribute
        Inherits Attribute
    End Class
End Namespace
