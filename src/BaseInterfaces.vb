' Defines the contracts shared across the model: a managed object carries an integer id and a
' name, can be written to and read back from an XML node, and answers field-map queries. Two
' generic repository interfaces declare get-all, create, update and delete, one blocking and one
' Task-returning.
Imports System.Xml

Public Interface IManagedObject
    Property MspObjectId As Integer
    Property MspObjectName As String

    Sub StoreInXml(argXmlNode As XmlNode)
    Sub RetrieveFromXml(argXmlNode As XmlNode)

    Function GetValueFromFieldMap(fieldMap As String, Optional context As IContext = Nothing, Optional doComparerOverride As Boolean = False) As Object
    Function GetStaticFieldMapNames() As List(Of String)
    Function GetFieldMapInformation(fieldMap As String, dataContext As IContext) As IFieldMapInformation
End Interface

''' <summary>
''' T is limited to reference types here, unlike the Task-based counterpart below.
''' </summary>
Public Interface IManagedRepository(Of T As Class)
    Function GetAll() As IList(Of T)
    Function Create(entity As T) As Integer
    Function Update(entity As T) As Integer
    Function Delete(entity As T) As Integer
End Interface

Public Interface IManagedRepositoryAsync(Of T)
    Function GetAllAsync() As Task(Of IList(Of T))
    Function CreateAsync(entity As T) As Task(Of Integer)
    Function UpdateAsync(entity As T) As Task(Of Integer)
    Function DeleteAsync(entity As T) As Task(Of Integer)
End Interface
