''' <summary>
''' Generic contract turning a string into T using a culture-specific format provider.
''' </summary>
Public Interface IParseable(Of T)
    Function Parse(Value As String, formatProvider As IFormatProvider) As T
End Interface
