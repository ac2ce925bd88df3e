''' <summary>
''' An enumeration with a single member, Svg, whose underlying value is 0.
''' </summary>
Public Enum BrowserBornRenderType
    Svg
End Enum
