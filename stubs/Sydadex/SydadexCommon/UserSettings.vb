' Stand-in for the maker's framework (Sydadex): user settings with their recent files, and the
' recent catalogs.
Imports System.Collections.ObjectModel

Namespace Sydadex.Common
Public Class RecentFile
  Public Property Location As FileLocation

  ''' <summary>What the entry stands for, rebuilt from its location.</summary>
  Protected Overridable Function ObjetoReciente() As Object
    Return Location
  End Function

  Public Function Abrir() As Object
    Return ObjetoReciente()
  End Function

  Public Overrides Function ToString() As String
    Return Location?.Localizator
  End Function
End Class

Public Class RecentFileCollection(Of T As {RecentFile, New})
  Inherits ObservableCollection(Of T)

  ''' <summary>The entry for location, put on top; a missing one is added when asked.</summary>
  Public Function FindRecentFile(location As FileLocation, add As Boolean) As T
    Dim found = Me.FirstOrDefault(Function(r) location.IsSameLocation(r.Location))
    If found IsNot Nothing Then
      Move(IndexOf(found), 0)
    ElseIf add Then
      found = New T With {.Location = location}
      Insert(0, found)
    End If
    Return found
  End Function
End Class

Public Interface IUserProperties(Of Out T)
  Sub Save()
  Function FindRecentFile(location As FileLocation, add As Boolean) As T
End Interface

Public MustInherit Class UserProperties(Of T As {RecentFile, New})
  Implements IUserProperties(Of T)

  Public Property RecentFiles As New RecentFileCollection(Of T)

  Protected MustOverride ReadOnly Property FicheroSettings As FileInfo

  Public Sub Save() Implements IUserProperties(Of T).Save
    FicheroSettings.Directory.CreateIfNotExists()
    FicheroSettings.WriteText(Me.SydadexSerialize())
  End Sub

  Public Function FindRecentFile(location As FileLocation, add As Boolean) As T Implements IUserProperties(Of T).FindRecentFile
    Return RecentFiles.FindRecentFile(location, add)
  End Function

  ''' <summary>The settings in file; new settings when there is no file.</summary>
  Public Shared Function Read(Of TProperties As {UserProperties(Of T), New})(file As FileInfo) As TProperties
    If Not file.Exists Then Return New TProperties()
    Return IO.File.ReadAllText(file.FullName).SydadexDeserialize(Of TProperties)()
  End Function
End Class

<SDL("RECENT CATALOG")>
Public Class RecentCatalog
  Public Property Location As FileLocation
  Public Property Guid As Guid

  Private Shared ReadOnly Property RecentFile As FileInfo
    Get
      Return New FileInfo(Path.Combine(Files.CurrentAppConfiguration.DirectoryName, "RecentCatalogs.xml"))
    End Get
  End Property

  ''' <summary>The recent catalogs, most recent first.</summary>
  Public Shared Function Recientes() As List(Of RecentCatalog)
    Return If(RecentFile.TrySydadexDeserialize(Of RecentCatalogList)()?.Items, New List(Of RecentCatalog))
  End Function

  Public Shared Sub UpdateRecentCatalog(location As FileLocation, guid As Guid)
    Dim list = Recientes()
    list.RemoveAll(Function(r) location.IsSameLocation(r.Location))
    list.Insert(0, New RecentCatalog With {.Location = location, .Guid = guid})
    RecentFile.Directory.CreateIfNotExists()
    RecentFile.WriteText((New RecentCatalogList With {.Items = list}).SydadexSerialize())
  End Sub

  Public Overrides Function ToString() As String
    Return Location?.Localizator
  End Function
End Class

<SDL("RECENT CATALOGS")>
Public Class RecentCatalogList
  Public Property Items As List(Of RecentCatalog)
End Class
End Namespace
