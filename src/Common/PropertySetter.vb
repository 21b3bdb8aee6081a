Imports System.ComponentModel
Imports System.Linq.Expressions

Namespace Obdedex.MeasurementFramework.Common

    ''' <summary>
    ''' Sets the backing field of a property and raises PropertyChanged on the owner, taking the
    ''' property name from an expression such as <c>Function() Me.Data</c>.
    ''' </summary>
    Public Class PropertySetter

        Private ReadOnly _owner As IPropertyChanged

        ''' <summary>
        ''' Creates a setter that raises the events of the given owner.
        ''' </summary>
        ''' <param name="owner">The object whose PropertyChanged is raised.</param>
        Public Sub New(owner As IPropertyChanged)
            Me._owner = owner
        End Sub

        ''' <summary>
        ''' Stores the new value into the field and raises PropertyChanged on the owner. The event is
        ''' raised on every call, also when the value did not change.
        ''' </summary>
        ''' <param name="newValue">The value to store.</param>
        ''' <param name="field">The backing field of the property.</param>
        ''' <param name="propertyExpression">An expression reading the property, e.g. <c>Function() Me.Data</c>.</param>
        Public Sub SetValueAndRaiseEvent(Of T)(newValue As T, ByRef field As T, propertyExpression As Expression(Of Func(Of T)))
            field = newValue
            Me._owner.OnPropertyChanged(New PropertyChangedEventArgs(GetPropertyName(propertyExpression)))
        End Sub

        ''' <summary>
        ''' The name of the member the expression reads. A conversion around the member access
        ''' (e.g. a value type boxed to Object) is looked through.
        ''' </summary>
        Private Shared Function GetPropertyName(Of T)(propertyExpression As Expression(Of Func(Of T))) As String
            Dim body As Expression = propertyExpression.Body
            Dim unary = TryCast(body, UnaryExpression)
            If unary IsNot Nothing AndAlso (unary.NodeType = ExpressionType.Convert OrElse unary.NodeType = ExpressionType.ConvertChecked) Then
                body = unary.Operand
            End If

            Return DirectCast(body, MemberExpression).Member.Name
        End Function

    End Class

End Namespace
