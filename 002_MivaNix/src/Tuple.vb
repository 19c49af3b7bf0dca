''' <summary>
''' Provides static method to create Tuple objects.
''' </summary>
Public NotInheritable Class Tuple
    ''' <summary>
    ''' No instances can be made; the class only holds the shared factory methods.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Creates a new Tuple that holds the given items.
    ''' </summary>
    ''' <typeparam name="T1">The type of the item.</typeparam>
    ''' <param name="item1">The item to store.</param>
    ''' <returns>A Tuple that holds the given items.</returns>
    Public Shared Function Create(Of T1)(item1 As T1) As Tuple(Of T1)
        Return New Tuple(Of T1)(item1)
    End Function

    ''' <summary>
    ''' Creates a new Tuple that holds the given items.
    ''' </summary>
    ''' <typeparam name="T1">The type of the first item.</typeparam>
    ''' <typeparam name="T2">The type of the second item.</typeparam>
    ''' <param name="item1">The first item to store.</param>
    ''' <param name="item2">The second item to store.</param>
    ''' <returns>A Tuple that holds the given items.</returns>
    Public Shared Function Create(Of T1, T2)(item1 As T1, item2 As T2) As Tuple(Of T1, T2)
        ' Create infers the type arguments from its parameters, so callers need not write them
        ' out. For example, SynchronizedTraceListener passes a [Delegate] and an Object() and gets
        ' a Tuple(Of [Delegate], Object()).
        Return New Tuple(Of T1, T2)(item1, item2)
    End Function

    ''' <summary>
    ''' Creates a new Tuple that holds the given items.
    ''' </summary>
    ''' <typeparam name="T1">The type of the first item.</typeparam>
    ''' <typeparam name="T2">The type of the second item.</typeparam>
    ''' <typeparam name="T3">The type of the third item.</typeparam>
    ''' <param name="item1">The first item to store.</param>
    ''' <param name="item2">The second item to store.</param>
    ''' <param name="item3">The third item to store.</param>
    ''' <returns>A Tuple that holds the given items.</returns>
    Public Shared Function Create(Of T1, T2, T3)(item1 As T1, item2 As T2, item3 As T3) As Tuple(Of T1, T2, T3)
        Return New Tuple(Of T1, T2, T3)(item1, item2, item3)
    End Function

    ''' <summary>
    ''' Creates a new Tuple that holds the given items.
    ''' </summary>
    ''' <typeparam name="T1">The type of the first item.</typeparam>
    ''' <typeparam name="T2">The type of the second item.</typeparam>
    ''' <typeparam name="T3">The type of the third item.</typeparam>
    ''' <typeparam name="T4">The type of the fourth item.</typeparam>
    ''' <param name="item1">The first item to store.</param>
    ''' <param name="item2">The second item to store.</param>
    ''' <param name="item3">The third item to store.</param>
    ''' <param name="item4">The fourth item to store.</param>
    ''' <returns>A Tuple that holds the given items.</returns>
    Public Shared Function Create(Of T1, T2, T3, T4)(item1 As T1, item2 As T2, item3 As T3, item4 As T4) As Tuple(Of T1, T2, T3, T4)
        ' No overload here takes more than four items.
        Return New Tuple(Of T1, T2, T3, T4)(item1, item2, item3, item4)
    End Function
End Class
