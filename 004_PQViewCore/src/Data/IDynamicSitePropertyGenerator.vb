' Contract for a component that produces values of one named site property for a Site through a
' Connection. It takes sequences of start and finish dates, reports progress through an integer
' callback, and fills a result list passed by reference.
Imports PQView.Core.Data
Imports PQView.Core.Interfaces

Namespace Data
    Public Interface IDynamicSitePropertyGenerator
        Inherits PQView.Core.Interfaces.IPQViewComponent

        ReadOnly Property PropertyName As String
        Property Priority As Integer
        Property Connection As IPQViewConnection
        Property Site As Site
        Property Progress As Action(Of Integer)


        Function GetPropertyValues(ByVal StartDate As IEnumerable(Of DateTime), ByVal FinishDate As IEnumerable(Of DateTime), ByRef Results As List(Of SitePropertyValue)) As Integer
    End Interface
End Namespace
