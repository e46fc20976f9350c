' Value converters for WPF bindings that turn strings, doubles and booleans into images, column
' widths, visibility, font weights and brushes, plus pass-through helpers for negation and for
' bundling several bound values. Each converter keeps no state and works only on the value handed
' to it, so one instance can be shared across bindings. Several converters throw from ConvertBack,
' so those suit one-way bindings only.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows.Media.Imaging
Imports System.Windows.Media

Namespace Core
Public Class ImageConverter
	Implements IValueConverter

	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
		Dim imageUriString As String = TryCast(value, String)

		' Non-string values come out of TryCast as Nothing, so they and empty strings give no
		' image instead of an exception.
		If String.IsNullOrEmpty(imageUriString) Then
			Return Nothing
		End If

		' The string must be an absolute URI, since the single-argument Uri constructor rejects
		' relative paths with a UriFormatException.
		Return New BitmapImage(New Uri(imageUriString))
	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		Throw New NotImplementedException()
	End Function
End Class


Public Class DataGridLengthConverter
	Implements IValueConverter
	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
		' Only a boxed Double counts: 120.0 becomes a 120-pixel width, while an Integer 120, a
		' string or Nothing all fall back to Auto.
		If TypeOf value Is Double Then
			Return New DataGridLength(DirectCast(value, Double), DataGridLengthUnitType.Pixel)
		End If
		Return DataGridLength.Auto
	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		Throw New NotImplementedException()
	End Function
End Class


Public Class BoolToCollapsedConverter
	Implements IValueConverter
	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
		' The Object is converted to Boolean late-bound, so True gives Visible and False gives
		' Collapsed, which removes the element from layout.
		If value Then
			Return System.Windows.Visibility.Visible
		Else
			Return System.Windows.Visibility.Collapsed
		End If
	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		' Any value other than Visible, including Hidden, maps back to False.
		If value = System.Windows.Visibility.Collapsed Then
			Return False
		ElseIf value = System.Windows.Visibility.Visible Then
			Return True
		Else
			Return False
		End If
	End Function
End Class


Public Class BoolToHiddenConverter
	Implements IValueConverter
	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
		If value Then
			Return System.Windows.Visibility.Visible
		Else
			' Hidden keeps the element's layout space, unlike the Collapsed converter above.
			Return System.Windows.Visibility.Hidden
		End If
	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		If value = System.Windows.Visibility.Hidden Then
			Return False
		ElseIf value = System.Windows.Visibility.Visible Then
			Return True
		Else
			Return False
		End If
	End Function
End Class


Public Class BoolToBoldFontWeightConverter
	Implements IValueConverter
	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
		If value Then
			Return System.Windows.FontWeights.Bold
		Else
			Return System.Windows.FontWeights.Normal
		End If
	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		' Font weights other than Bold, such as SemiBold, map back to False.
		If CType(value, System.Windows.FontWeight) = FontWeights.Bold Then
			Return True
		ElseIf CType(value, System.Windows.FontWeight) = FontWeights.Normal Then
			Return False
		Else
			Return False
		End If
	End Function
End Class


Public Class BoolToGrayForegroundConverter
	Implements IValueConverter
	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
		If value Then
			Return Brushes.Black
		Else
			Return Brushes.Gray
		End If
	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		' Comparison is by reference, so only the shared Brushes.Black instance maps back to True;
		' a separately created black brush gives False.
		If value Is Brushes.Black Then
			Return True
		ElseIf value Is Brushes.Gray Then
			Return False
		Else
			Return False
		End If
	End Function
End Class


Public Class BoolNegationConverter
	Implements IValueConverter

	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
		' Late-bound Not on a Boolean flips it, so the same operation serves both directions.
		Return Not value
	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		Return Not value
	End Function
End Class


Public Class MultiParameterConverter
	Implements System.Windows.Data.IMultiValueConverter

	Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
		' Returns a separate array holding the same bound values in binding order, so the consumer
		' receives all of them as a single object.
		Return values.Clone()
	End Function

	Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
		Throw New NotImplementedException()
	End Function
End Class

Public Class EmptyTextToVisibilityConverter
	Implements IValueConverter
	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
		' Nothing, non-string or whitespace-only values give Visible and any other text gives
		' Collapsed; for example "  " shows the element and "a" hides it.
		Return If(String.IsNullOrWhiteSpace(TryCast(value, String)), Visibility.Visible, Visibility.Collapsed)
	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		Throw New NotSupportedException()
	End Function
End Class
End Namespace
