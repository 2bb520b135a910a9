' Stand-in for the maker's framework (Sydadex): its XML serializer. A type is written as an element
' named after its [SDL] name (an [ObsoleteName] is read too), holding one element per public
' read/write property; [NoSerialize] properties and indexers are skipped.
Imports System.Collections
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Xml

Namespace Sydadex.Common
Public Module Serialization

  Private ReadOnly FoundTypes As New Dictionary(Of String, Type)

  Private Function TypeName(t As Type) As String
    Return If(t.GetCustomAttribute(Of SDLAttribute)(False)?.Name, t.Name)
  End Function

  Private Function IsNamed(t As Type, name As String) As Boolean
    Return TypeName(t) = name OrElse t.Name = name OrElse
      t.GetCustomAttributes(Of ObsoleteNameAttribute)(False).Any(Function(a) a.Name = name)
  End Function

  ''' <summary>The type written under name: the declared type or one assignable to it.</summary>
  Private Function FindType(name As String, declared As Type) As Type
    If IsNamed(declared, name) Then Return declared
    Dim key = declared.FullName & "|" & name
    SyncLock FoundTypes
      If Not FoundTypes.ContainsKey(key) Then
        Dim found = SearchAssemblies().SelectMany(AddressOf LoadableTypes).FirstOrDefault(Function(t) IsWrittenAs(t, name, declared))
        If found Is Nothing Then Throw New SydadexException($"Unknown type '{name}'")
        FoundTypes(key) = found
      End If
      Return FoundTypes(key)
    End SyncLock
  End Function

  ''' <summary>False too for a type that can't be loaded, such as one built on a missing library.</summary>
  Private Function IsWrittenAs(t As Type, name As String, declared As Type) As Boolean
    Try
      Return IsNamed(t, name) AndAlso Not t.IsAbstract AndAlso declared.IsAssignableFrom(t)
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>The loaded assemblies and the ones they reference, which may hold written types.</summary>
  Private Iterator Function SearchAssemblies() As IEnumerable(Of Assembly)
    Dim seen As New HashSet(Of String)
    For Each asm In AppDomain.CurrentDomain.GetAssemblies().Where(Function(a) Not a.IsDynamic).ToList()
      If seen.Add(asm.FullName) Then Yield asm
      For Each ref In asm.GetReferencedAssemblies()
        If seen.Add(ref.FullName) Then
          Dim loaded As Assembly = Nothing
          Try
            loaded = Assembly.Load(ref)
          Catch ex As Exception
          End Try
          If loaded IsNot Nothing Then Yield loaded
        End If
      Next
    Next
  End Function

  Private Function LoadableTypes(asm As Assembly) As IEnumerable(Of Type)
    Try
      Return asm.GetTypes()
    Catch ex As ReflectionTypeLoadException
      Return ex.Types.Where(Function(t) t IsNot Nothing)
    Catch ex As Exception
      Return {}
    End Try
  End Function

  Private Function Properties(t As Type) As IEnumerable(Of PropertyInfo)
    Return t.GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(
      Function(p) p.CanRead AndAlso p.GetSetMethod() IsNot Nothing AndAlso p.GetIndexParameters().Length = 0 AndAlso
        p.GetCustomAttribute(Of NoSerializeAttribute)() Is Nothing)
  End Function

  Private Function IsText(t As Type) As Boolean
    Return t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String) OrElse t Is GetType(Guid) OrElse GetType(FileSystemInfo).IsAssignableFrom(t)
  End Function

  Private Function ToText(value As Object) As String
    If TypeOf value Is FileSystemInfo Then Return DirectCast(value, FileSystemInfo).FullName
    Return Convert.ToString(value, CultureInfo.InvariantCulture)
  End Function

  Private Function FromText(text As String, t As Type) As Object
    If t.IsEnum Then Return [Enum].Parse(t, text)
    If t Is GetType(Guid) Then Return Guid.Parse(text)
    If t Is GetType(FileInfo) Then Return New FileInfo(text)
    If t Is GetType(DirectoryInfo) Then Return New DirectoryInfo(text)
    Return Convert.ChangeType(text, t, CultureInfo.InvariantCulture)
  End Function

  Private Function WriteObject(o As Object) As XElement
    Dim t = o.GetType()
    Dim e As New XElement(XmlConvert.EncodeLocalName(TypeName(t)))
    If IsText(t) Then
      e.Value = ToText(o)
      Return e
    End If
    For Each p In Properties(t)
      Dim value = p.GetValue(o)
      If value Is Nothing Then Continue For
      Dim pe As New XElement(p.Name)
      If IsText(value.GetType()) Then
        pe.Value = ToText(value)
      ElseIf TypeOf value Is XDocument Then
        pe.Add(New XElement(DirectCast(value, XDocument).Root))
      ElseIf TypeOf value Is IEnumerable Then
        pe.Add(DirectCast(value, IEnumerable).Cast(Of Object).Where(Function(i) i IsNot Nothing).Select(AddressOf WriteObject))
      Else
        pe.Add(WriteObject(value))
      End If
      e.Add(pe)
    Next
    Return e
  End Function

  Private Function ItemType(t As Type) As Type
    Dim enumerable = If(t.IsGenericType AndAlso t.GetGenericTypeDefinition() Is GetType(IEnumerable(Of)), t,
      t.GetInterfaces().FirstOrDefault(Function(i) i.IsGenericType AndAlso i.GetGenericTypeDefinition() Is GetType(IEnumerable(Of))))
    Return If(enumerable?.GetGenericArguments()(0), GetType(Object))
  End Function

  Private Function ReadValue(e As XElement, t As Type, existing As Object) As Object
    If IsText(t) Then Return FromText(e.Value, t)
    If t Is GetType(XDocument) Then Return New XDocument(e.Elements().First())
    If GetType(IEnumerable).IsAssignableFrom(t) Then
      Dim itemT = ItemType(t)
      Dim list As IList = If(t.IsInterface, Activator.CreateInstance(GetType(List(Of)).MakeGenericType(itemT)),
                 If(TryCast(existing, IList), Activator.CreateInstance(t)))
      list.Clear()
      For Each item In e.Elements()
        list.Add(ReadObject(item, itemT))
      Next
      Return list
    End If
    Return ReadObject(e.Elements().First(), t)
  End Function

  Private Function ReadObject(e As XElement, declared As Type) As Object
    Dim t = FindType(XmlConvert.DecodeName(e.Name.LocalName), declared)
    If IsText(t) Then Return FromText(e.Value, t)
    Dim o = Activator.CreateInstance(t, True)
    Fill(e, o, Nothing)
    Return o
  End Function

  ''' <summary>Sets every serialized property of o from e; a property e lacks was Nothing.</summary>
  Private Sub Fill(e As XElement, o As Object, excludedProperties As IEnumerable(Of String))
    For Each p In Properties(o.GetType())
      If excludedProperties IsNot Nothing AndAlso excludedProperties.Contains(p.Name) Then Continue For
      Dim pe = e.Element(p.Name)
      If pe IsNot Nothing Then
        p.SetValue(o, ReadValue(pe, p.PropertyType, p.GetValue(o)))
      ElseIf Not p.PropertyType.IsValueType Then
        p.SetValue(o, Nothing)
      End If
    Next
  End Sub

  <Extension>
  Public Function SydadexSerialize(o As Object) As String
    Return WriteObject(o).ToString()
  End Function

  <Extension>
  Public Function SydadexDeserialize(Of T)(xml As String) As T
    Return ReadObject(XElement.Parse(xml), GetType(T))
  End Function

  <Extension>
  Public Function SydadexDeserialize(Of T)(location As FileLocation) As T
    Return File.ReadAllText(location.Localizator).SydadexDeserialize(Of T)()
  End Function

  ''' <summary>Nothing when the file can't be read as a T.</summary>
  <Extension>
  Public Function TrySydadexDeserialize(Of T)(file As FileInfo) As T
    Try
      Return IO.File.ReadAllText(file.FullName).SydadexDeserialize(Of T)()
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  ''' <summary>Reads xml into an existing object, leaving the excluded properties as they are.</summary>
  <Extension>
  Public Sub SydadexDeserializeInto(xml As String, target As Object, Optional excludedProperties As IEnumerable(Of String) = Nothing)
    Fill(XElement.Parse(xml), target, excludedProperties)
  End Sub

  <Extension>
  Public Function SydadexClone(Of T)(o As T) As T
    Return o.SydadexSerialize().SydadexDeserialize(Of T)()
  End Function

End Module
End Namespace
