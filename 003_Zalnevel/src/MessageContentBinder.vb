Imports System.Runtime.Serialization

''' <summary>
''' Binds only the types that message content is made of: this library's own types, the
''' framework's value types, strings, versions, IP addresses and end points, arrays of these and
''' the framework's collections of them. Received content naming any other type is refused.
''' </summary>
Friend NotInheritable Class MessageContentBinder
    Inherits SerializationBinder

    Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
        ' The simple assembly name is the fallback, as with FormatterAssemblyStyle.Simple.
        Dim contentType As Type = If(Type.GetType(typeName & ", " & assemblyName), Type.GetType(typeName & ", " & New Reflection.AssemblyName(assemblyName).Name))
        If Not IsContentType(contentType) Then Throw New SerializationException("Message content may not hold the type " & typeName)
        Return contentType
    End Function

    Private Shared Function IsContentType(ByVal contentType As Type) As Boolean
        If contentType Is Nothing Then Return False
        If contentType.IsArray Then Return IsContentType(contentType.GetElementType())
        If contentType.IsGenericType AndAlso Not contentType.GetGenericArguments().All(AddressOf IsContentType) Then Return False
        If contentType.Assembly Is GetType(MessageContentBinder).Assembly OrElse contentType.IsPrimitive OrElse contentType.IsEnum Then Return True
        If contentType Is GetType(String) OrElse contentType Is GetType(Version) OrElse contentType Is GetType(Net.IPAddress) OrElse contentType Is GetType(Net.IPEndPoint) Then Return True
        If contentType.Assembly IsNot GetType(Object).Assembly Then Return False
        Return (contentType.IsValueType AndAlso contentType.Namespace = "System") OrElse contentType.Namespace = "System.Collections" OrElse contentType.Namespace = "System.Collections.Generic"
    End Function

End Class
