' Wraps a record's XML text so it can pass as an XmlData and back as a plain string, implicitly in
' both directions. A Nothing reference stays Nothing through either conversion, while ToString
' turns a missing text into "". The IConvertible members route late-bound string conversion of a
' boxed XmlData to the same text.
Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>
    ''' A record's XML text held as XmlData (the callers write it XMLData): it takes and gives
    ''' back the plain string, so record XML read as text can be kept in an XmlData variable.
    ''' </summary>
    Partial Public Class XmlData
        Implements IConvertible

        ''' <summary>The XML text.</summary>
        Public ReadOnly Property Xml As String

        ''' <summary>Wraps the XML text.</summary>
        Public Sub New(xml As String)
            ' The text is stored exactly as given, without parsing or checking, and calling New
            ' directly can store Nothing.
            Me.Xml = xml
        End Sub

        ''' <summary>The XML text as an XmlData (Nothing for Nothing).</summary>
        Public Shared Widening Operator CType(xml As String) As XmlData
            ' A Nothing string gives a Nothing XmlData rather than one wrapping Nothing, so "Is
            ' Nothing" checks on the converted variable still hold. Being Widening, it needs no
            ' cast even under Option Strict On.
            Return If(xml Is Nothing, Nothing, New XmlData(xml))
        End Operator

        ''' <summary>The XML text of an XmlData (Nothing for Nothing).</summary>
        Public Shared Widening Operator CType(data As XmlData) As String
            ' The null-conditional makes a Nothing XmlData convert to Nothing instead of throwing.
            Return data?.Xml
        End Operator

        ''' <summary>The XML text.</summary>
        Public Overrides Function ToString() As String
            ' Unlike the String conversion, a missing text gives "", so interpolation and
            ' concatenation never see Nothing.
            Return If(Xml, "")
        End Function


#Region "IConvertible: CStr of an XmlData held in an Object gives its text; other conversions are invalid"

        ''' <summary>
        ''' Reports String as the type code, so converters that choose by type code treat the value
        ''' as text.
        ''' </summary>
        Private Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode
            Return TypeCode.String
        End Function

        Private Function ToStringIC(provider As IFormatProvider) As String Implements IConvertible.ToString
            ' Returns the raw text, which can be Nothing, unlike the ToString override.
            Return Xml
        End Function

        Private Function ToType(conversionType As Type, provider As IFormatProvider) As Object Implements IConvertible.ToType
            ' Asking for Object also yields the text itself rather than the wrapper; any other
            ' target, for example Integer, throws.
            If conversionType Is GetType(String) OrElse conversionType Is GetType(Object) Then Return Xml
            Throw New InvalidCastException()
        End Function

        ''' <summary>
        ''' Generic so that each typed member can hand back its own return type while always
        ''' throwing; ToInt32 calls Invalid(Of Integer) and the exception leaves before any value is
        ''' returned.
        ''' </summary>
        Private Function Invalid(Of T)() As T
            Throw New InvalidCastException()
        End Function

        Private Function ToBoolean(p As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
            Return Invalid(Of Boolean)()
        End Function
        Private Function ToChar(p As IFormatProvider) As Char Implements IConvertible.ToChar
            Return Invalid(Of Char)()
        End Function
        Private Function ToSByte(p As IFormatProvider) As SByte Implements IConvertible.ToSByte
            Return Invalid(Of SByte)()
        End Function
        Private Function ToByte(p As IFormatProvider) As Byte Implements IConvertible.ToByte
            Return Invalid(Of Byte)()
        End Function
        Private Function ToInt16(p As IFormatProvider) As Short Implements IConvertible.ToInt16
            Return Invalid(Of Short)()
        End Function
        Private Function ToUInt16(p As IFormatProvider) As UShort Implements IConvertible.ToUInt16
            Return Invalid(Of UShort)()
        End Function
        Private Function ToInt32(p As IFormatProvider) As Integer Implements IConvertible.ToInt32
            Return Invalid(Of Integer)()
        End Function
        Private Function ToUInt32(p As IFormatProvider) As UInteger Implements IConvertible.ToUInt32
            Return Invalid(Of UInteger)()
        End Function
        Private Function ToInt64(p As IFormatProvider) As Long Implements IConvertible.ToInt64
            Return Invalid(Of Long)()
        End Function
        Private Function ToUInt64(p As IFormatProvider) As ULong Implements IConvertible.ToUInt64
            Return Invalid(Of ULong)()
        End Function
        Private Function ToSingle(p As IFormatProvider) As Single Implements IConvertible.ToSingle
            Return Invalid(Of Single)()
        End Function
        Private Function ToDouble(p As IFormatProvider) As Double Implements IConvertible.ToDouble
            Return Invalid(Of Double)()
        End Function
        Private Function ToDecimal(p As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
            Return Invalid(Of Decimal)()
        End Function
        Private Function ToDateTime(p As IFormatProvider) As Date Implements IConvertible.ToDateTime
            Return Invalid(Of Date)()
        End Function

#End Region

    End Class

End Namespace
