''' <summary>
''' The culture that OnStart and every timer handler install, so that a timestamp reads and
''' converts as "yyyy/MM/dd HH:mm:ss".
''' </summary>
Public Module modCulture
    Public CI As New Globalization.CultureInfo("en-US")
    Public DTI As New Globalization.DateTimeFormatInfo With {.ShortDatePattern = "yyyy/MM/dd", .LongTimePattern = "HH:mm:ss"}
End Module
