' Picks one of two brushes from a bound Boolean value, for one-way WPF bindings: True gives
' HighlightColor and False gives DefaultColor.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Public Class Converter_Boolean2Color_Reversed
    Implements IValueConverter

    Public Property ValueToHighlight As Boolean

    Public Property HighlightColor As Brush

    Public Property DefaultColor As Brush

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' CBool turns Nothing into False, so a null source gets DefaultColor; a value it cannot
        ' convert throws.
        If CBool(value) = True Then
            Return _highlightColor
        Else
            Return _defaultColor
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Any two-way binding that writes back through this converter throws.
        Throw New NotSupportedException
    End Function
End Class
