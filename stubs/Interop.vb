' Stand-in for the control system's COM interop, Afw.Interop.ABBObjectAutomationInterfaces, which
' can't be had here. It holds only the members that MainWindow.RunSystem calls, and reads the system
' from SystemObjects.txt beside this assembly: one object a line, in the order in which the structure
' cursor walks them, indented two spaces a level below its parent, as
' id;name;object type name;count of own aspects;count of inherited aspects

Public Interface ABBSystems
    ReadOnly Property DefaultSystem As ABBSystem
End Interface

Public Class ABBSystemsClass
    Implements ABBSystems

    ''' <summary>Throws where SystemObjects.txt is missing, as on a machine without the system.</summary>
    Public ReadOnly Property DefaultSystem As ABBSystem Implements ABBSystems.DefaultSystem
        Get
            Return New ABBSystem(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(GetType(ABBSystem).Assembly.Location), "SystemObjects.txt"))
        End Get
    End Property
End Class

Public Class ABBSystem
    Private ReadOnly all As New List(Of ABBObject)

    Friend Sub New(file As String)
        For Each line In System.IO.File.ReadAllLines(file)
            If line.Trim() <> "" Then all.Add(New ABBObject(line))
        Next
    End Sub

    ''' <summary>The object of that name and its direct children.</summary>
    Public Function Objects(name As String) As ABBObjects
        Dim i = all.FindIndex(Function(o) o.Name = name)
        Dim found As New List(Of ABBObject) From {all(i)}
        For j = i + 1 To all.Count - 1
            If all(j).Depth <= all(i).Depth Then Exit For
            If all(j).Depth = all(i).Depth + 1 Then found.Add(all(j))
        Next
        Return New ABBObjects(found)
    End Function

    Public ReadOnly Property StructureCursor As ABBStructureCursor
        Get
            Return New ABBStructureCursor(all)
        End Get
    End Property

    Public ReadOnly Property AspectCategories As ABBAspectCategories
        Get
            Return New ABBAspectCategories(all)
        End Get
    End Property
End Class

Public Class ABBObject
    Public ReadOnly Property Id As String
    Public ReadOnly Property Name As String
    Public ReadOnly Property ObjectType As ABBObjectType
    Friend ReadOnly Depth, OwnAspects, InheritedAspects As Integer

    Friend Sub New(line As String)
        Depth = (line.Length - line.TrimStart().Length) \ 2
        Dim fields = line.Trim().Split(";"c)
        Id = fields(0)
        Name = fields(1)
        ObjectType = New ABBObjectType(fields(2))
        OwnAspects = CInt(fields(3))
        InheritedAspects = CInt(fields(4))
    End Sub
End Class

Public Class ABBObjectType
    Public ReadOnly Property Name As String

    Friend Sub New(name As String)
        Me.Name = name
    End Sub
End Class

Public Class ABBObjects
    Private ReadOnly items As List(Of ABBObject)

    Friend Sub New(items As List(Of ABBObject))
        Me.items = items
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return items.Count
        End Get
    End Property

    Public Function [Object](index As Integer) As ABBObject
        Return items(index)
    End Function
End Class

''' <summary>Walks the objects in the file's order; past the last one, Object throws.</summary>
Public Class ABBStructureCursor
    Private ReadOnly all As List(Of ABBObject)
    Private index As Integer

    Friend Sub New(all As List(Of ABBObject))
        Me.all = all
    End Sub

    Public Sub SetCursor(objectName As String, structureName As String)
        index = all.FindIndex(Function(o) o.Name = objectName)
    End Sub

    Public Sub MarkSubtree()
    End Sub

    Public Function CursorNext() As Boolean
        index += 1
        Return index < all.Count
    End Function

    Public ReadOnly Property [Object] As ABBObject
        Get
            Return all(index)
        End Get
    End Property
End Class

Public Class ABBAspectCategories
    Private ReadOnly all As List(Of ABBObject)

    Friend Sub New(all As List(Of ABBObject))
        Me.all = all
    End Sub

    ''' <summary>The aspects of the object with that id.</summary>
    Public Function AspectCategory(id As String) As ABBAspectCategory
        Return New ABBAspectCategory(all.Find(Function(o) o.Id = id))
    End Function
End Class

Public Class ABBAspectCategory
    Public ReadOnly Property Aspects As ABBAspects

    Friend Sub New(owner As ABBObject)
        Aspects = New ABBAspects(owner)
    End Sub
End Class

Public Class ABBAspects
    Private ReadOnly owner As ABBObject
    Private inherited As Boolean

    Friend Sub New(owner As ABBObject)
        Me.owner = owner
    End Sub

    Public Sub IncludeInheritedAspects(include As Boolean)
        inherited = include
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return owner.OwnAspects + If(inherited, owner.InheritedAspects, 0)
        End Get
    End Property
End Class
