' Abstract base for loaders of table relationships: it keeps only the connection string, with no
' highlighter, requires LoadRelationships from subclasses and exposes the collection in oAssocColl
' through Relationships. The protected ReportLoad helpers exist because only this declaring class
' may raise its events.
Imports ServersDLL
Public MustInherit Class RelationshipLoader
     Public Event ReportProgress(ByVal pCurrent As Int32)
     Public Event ReportMessage(ByVal pMessage As String)
     Public Event ReportError(ByVal ex As Exception)
     Public Event Finished(ByVal oServer As Object)

     Friend oAssocColl As ServersDLL.DataLayer.RelationshipCollection = New ServersDLL.DataLayer.RelationshipCollection
     Friend oConnectionString As ConnectionString.ConnectionString


     Public Sub New(ByVal ConnectionString As ConnectionString.ConnectionString)
         oConnectionString = ConnectionString

     End Sub

     Protected Sub ReportLoadError(ByVal ex As Exception)
         RaiseEvent ReportError(ex)
     End Sub

     Protected Sub ReportLoadMessage(ByVal pMessage As String)
         RaiseEvent ReportMessage(pMessage)
     End Sub

     Protected Sub ReportLoadProgress(ByVal pCurrent As Integer)
         RaiseEvent ReportProgress(pCurrent)
     End Sub

     Public ReadOnly Property Relationships() As ServersDLL.DataLayer.RelationshipCollection
         Get
             ' Returns the collection held in oAssocColl; no copy is made here.
             Return oAssocColl
         End Get
     End Property

     Public MustOverride Sub LoadRelationships()

 End Class
