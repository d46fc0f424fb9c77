' Marker attribute for classes that carries no data; subclasses do not inherit it.
Imports System
Namespace JSON.Attributes
<AttributeUsage(AttributeTargets.Class, Inherited:=False)> _
Public Class SerializeBaseAttribute
    Inherits Attribute
End Class
End Namespace
