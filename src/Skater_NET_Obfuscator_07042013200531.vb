''' <summary>
''' Applies only to assemblies or classes, at most once per target.
''' </summary>
<AttributeUsage(AttributeTargets.Assembly Or AttributeTargets.Class)> 'Do Not Touch
Public Class Skater_NET_Obfuscator_07042013200531 'Do Not Touch
    Inherits Attribute 'Do Not Touch
    Public hy As String
End Class
