' Stand-in for Helm's base assembly (SOLTAVIK.Base.Enumerators): the data types of properties, settings
' and limits. The core's files name each type in several ways; the names here are those, on one value a type.
Namespace SOLTAVIK.Base.Enumerators

    Public Enum DataTypeEnum As Byte
        Unknown = 0
        [String] = 1
        stringType = [String]
        typeString = [String]
        vbString = [String]
        [Integer] = 2
        vbInt = [Integer]
        [Boolean] = 3
        Bool = [Boolean]
        vbBoolean = [Boolean]
        [Decimal] = 4
        vbDecimal = [Decimal]
        Tickbox = 5
        Usage = 6
        Vector = 7
    End Enum

    ''' <summary>Reads a data type from its name or number, as provider configuration files give it.</summary>
    Public NotInheritable Class DataType

        Private Sub New()
        End Sub

        ''' <summary>The type named (whatever the case) or numbered by Text; Unknown when none is.</summary>
        Public Shared Function ConvertToDataType(ByVal Text As String) As DataTypeEnum
            Dim value As DataTypeEnum
            If Text IsNot Nothing AndAlso [Enum].TryParse(Text.Trim(), True, value) AndAlso [Enum].IsDefined(GetType(DataTypeEnum), value) Then
                Return value
            End If
            Return DataTypeEnum.Unknown
        End Function

    End Class

End Namespace
