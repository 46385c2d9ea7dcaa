Option Strict On
Option Explicit On

Imports ElvaRiaPackageUtil

''' <summary>
''' Pairs a filter parameter with the predicate that tests a record against it. Parameter holds
''' whatever the predicate expects, such as a CvCategory for category items.
''' </summary>
Friend Class FilterData
    Implements IFilterData

    ''' <summary>
    ''' Gets/sets the test filter method.
    ''' </summary>
    Public Property FilterMethod() As Func(Of Object, ICvdbRecord, Boolean) Implements IFilterData.FilterMethod

#Region " IFilterData implementation "

    ''' <summary>
    ''' Gets/sets the filter parameter.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Parameter() As Object Implements IFilterData.Parameter
        Get
            Return Me._Parameter
        End Get
        Set(ByVal value As Object)
            Me._Parameter = value
        End Set
    End Property
    Private _Parameter As Object

#End Region

End Class
