' Binds an enum property to radio buttons, where each button's converter parameter names one enum
' member. Convert checks its button when the source holds that member. ConvertBack writes the
' member back only when the button becomes checked. For example, with value Mode.B, the parameter
' "B" yields True and the parameter "A" yields False.
Imports System.Windows.Data
Imports System.Globalization

''' <summary>
''' Enumと真偽値を変換するConverter
''' </summary>
Public Class EnumBooleanConverter
    Implements IValueConverter


    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If value Is Nothing OrElse parameter Is Nothing Then
            Return False
        End If

        ' Values that match no defined member, such as unnamed numbers, leave every button
        ' unchecked.
        If Not [Enum].IsDefined(value.GetType(), value) Then
            Return False
        End If

        ' Enum.Parse throws if the parameter text is neither a member name nor a number.
        Dim parameterValue As Object = [Enum].Parse(value.GetType(), parameter.ToString())

        Return parameterValue = value
    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        If value Is Nothing OrElse parameter Is Nothing Then
            Return Nothing
        End If

        Dim isChecked As Boolean = CBool(value)
        Dim parameterString As String = parameter.ToString()

        ' Only the checked button writes its member back; an unchecked one leaves the source as it
        ' is.
        If isChecked Then
            ' targetType is the source property's enum type, so the parameter text becomes that
            ' type's member.
            Return [Enum].Parse(targetType, parameterString)
        End If

        Return Binding.DoNothing
    End Function

End Class
