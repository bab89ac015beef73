' Adds extension methods: one reads the Description attribute text of an enum value, and one
' formats an integer with digit grouping and no decimals.
Imports System.ComponentModel
Imports System.Reflection

#Region "Enums"
Public Module EnumExtensions
    <System.Runtime.CompilerServices.Extension>
    Public Function GetDescription(ByVal this As [Enum]) As String
        Dim lzType As Type = this.GetType()
        Dim lstrName As String = [Enum].GetName(lzType, this)

        ' An empty name means the value matches no single declared member, so there is no field to
        ' read.
        If lstrName = "" Then
            Return ""
        End If

        Dim lzFieldInfo As FieldInfo = lzType.GetField(lstrName)

        If lzFieldInfo Is Nothing Then
            Return ""
        End If

        Dim lzAttribute As DescriptionAttribute = DirectCast(Attribute.GetCustomAttribute(lzFieldInfo, GetType(DescriptionAttribute)), DescriptionAttribute)

        If lzAttribute Is Nothing Then
            Return ""
        End If

        Return lzAttribute.Description
    End Function
End Module

#End Region

#Region "Integers"
Public Module IntegerExtensions
    <System.Runtime.CompilerServices.Extension>
    Public Function CommaFormatted(ByVal this As Integer) As String
        ' Uses zero decimals, no parentheses for negatives, and the default digit grouping. Under
        ' en-US settings, 1234567 gives "1,234,567".
        Return FormatNumber(this, 0, TriState.UseDefault, TriState.False)
    End Function
End Module
#End Region
