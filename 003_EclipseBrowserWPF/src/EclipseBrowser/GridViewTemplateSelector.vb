Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media

Namespace EclipseBrowser

    ''' <summary>
    ''' Picks the Browser's cell template keyed by the column's display type (CELLTYPE_...) and puts
    ''' the column in the cell's Tag, where the template reaches it as its TemplatedParent's Tag.
    ''' </summary>
    Friend Class GridViewTemplateSelector
        Inherits DataTemplateSelector

        Private MyColumn As EclipseColumnViewModel

        Public Sub New(col As EclipseColumnViewModel)
            MyColumn = col
        End Sub

        Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
            Dim cell = DirectCast(container, FrameworkElement)
            cell.Tag = MyColumn
            Return TryCast(cell.TryFindResource(MyColumn.BaseType.DisplayType), DataTemplate)
        End Function

    End Class

    ''' <summary>
    ''' For the cell templates. values(0) is a node member, values(1) the column (the cell's Tag).
    ''' A dictionary is read at the column's key, a list at the column's index; the result is a
    ''' Visibility (Visible when it equals the column's key), a Brush (the colour of the column's
    ''' value), a check state or the value itself. With a ConverterParameter, values(0) is the node
    ''' and the result is that indexed member at index values(2).
    ''' </summary>
    Friend Class CellConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
            Try
                If parameter IsNot Nothing Then Return CallByName(values(0), CStr(parameter), CallType.Get, CInt(values(2)))
                Dim col = TryCast(values(1), EclipseColumnViewModel)
                If col Is Nothing Then Return DependencyProperty.UnsetValue
                Dim value As Object = values(0)
                If TypeOf value Is IDictionary Then
                    value = If(DirectCast(value, IDictionary).Contains(col.Key), DirectCast(value, IDictionary)(col.Key), Nothing)
                ElseIf TypeOf value Is IList Then
                    value = If(col.Index < DirectCast(value, IList).Count, DirectCast(value, IList)(col.Index), Nothing)
                End If
                If targetType Is GetType(Visibility) Then Return If(col.Key <> "" AndAlso Equals(value, col.Key), Visibility.Visible, Visibility.Collapsed)
                If targetType Is GetType(Brush) Then
                    Dim v = col.Values.FirstOrDefault(Function(mv) mv.Value = CStr(value))
                    Return New SolidColorBrush(If(v Is Nothing, Colors.Transparent, v.Colour))
                End If
                If targetType Is GetType(Boolean?) Then Return String.Equals(CStr(value), "True", StringComparison.OrdinalIgnoreCase)
                If TypeOf value Is String() Then Return String.Join(", ", DirectCast(value, String()))
                Return If(targetType Is GetType(String) AndAlso value IsNot Nothing, value.ToString, value)
            Catch ex As Exception
                Return DependencyProperty.UnsetValue
            End Try
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotSupportedException
        End Function

    End Class

End Namespace
