Imports System.Globalization

''' <summary>
''' Theme key InverseBoolToVis: shows what the bound value hides. A Visibility or a Boolean comes
''' in; Visible or True gives Collapsed, anything else Visible.
''' </summary>
Public Class InverseBoolToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim shown As Boolean = If(TypeOf value Is Visibility, CType(value, Visibility) = Visibility.Visible, TypeOf value Is Boolean AndAlso CBool(value))
        Return If(shown, Visibility.Collapsed, Visibility.Visible)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function

End Class
