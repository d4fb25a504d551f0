' Stand-in for the CAD program's COM server (type library NALLCOMSERVERLib), with only the
' members that allCOM2022 and allCOM2017 call. Everything it answers comes from the session file
' (Session.vb); the Apply, Change, Set, Import and Execute calls write the changed session back.

Imports System.IO

''' <summary>
''' Imitates the CAD program's object model over one Session that AllplApplication reads when it is
''' created. ActiveProject and ActiveDocument return new wrapper objects on each call, yet these
''' wrappers, and the layouts, elements and utilities they return in turn, all work on that same
''' Session's in-memory sections. Project values come from the [Project] section. The active layout
''' comes from the [Layout n] section that the ActiveLayout key names. Rooms and smart symbols come
''' from every section titled Room or SmartSymbol, so a file may hold several of each. Values are
''' kept as text: dates and other objects pass through Session.FormatValue and ParseDate, and a
''' missing key reads as an empty string. Setters such as a layout's Name or SetChecked change only
''' memory until a later saving call, such as ApplyAttributes, on the same application writes the
''' whole session, while AllplService.Execute reads a fresh Session from the file and so sees only
''' what was already saved.
''' </summary>
Public Class AllplApplication
    Private ReadOnly m_Session As Session

    Public Sub New()
        m_Session = New Session()
    End Sub

    Public ReadOnly Property ActiveProject As AllplProject
        Get
            Return New AllplProject(m_Session)
        End Get
    End Property

    Public ReadOnly Property ActiveDocument As AllplDocument
        Get
            Return New AllplDocument(m_Session)
        End Get
    End Property

    Public Sub ApplyProject()
        m_Session.Save()
    End Sub
End Class

Public Class AllplProject
    Private ReadOnly m_Session As Session
    Private ReadOnly m_Section As SessionSection

    Friend Sub New(ByVal session As Session)
        m_Session = session
        m_Section = session.Section("Project")
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return m_Section.GetValue("Name")
        End Get
    End Property

    Public ReadOnly Property Path As String
        Get
            Return m_Section.GetValue("Path")
        End Get
    End Property

    Public ReadOnly Property Owner As String
        Get
            Return m_Section.GetValue("Owner")
        End Get
    End Property

    Public ReadOnly Property AttributeTypes As AttributeTypes
        Get
            Return New AttributeTypes(m_Section.WithPrefix("AttributeType."))
        End Get
    End Property

    ''' <summary>Row 0 holds the names, row 1 the values.</summary>
    Public Property Attributes As Object
        Get
            Dim list As List(Of String()) = m_Section.WithPrefix("Attribute.")
            Dim table(1, list.Count - 1) As Object
            For i As Integer = 0 To list.Count - 1
                table(0, i) = list(i)(0)
                table(1, i) = list(i)(1)
            Next
            Return table
        End Get
        Set(ByVal value As Object)
            For i As Integer = 0 To UBound(value, 2)
                m_Section.SetValue("Attribute." & CStr(value(0, i)), Session.FormatValue(value(1, i)))
            Next
        End Set
    End Property

    Public Sub ApplyAttributes()
        m_Session.Save()
    End Sub

    Public ReadOnly Property ActiveLayout As AllplLayout
        Get
            Return New AllplLayout(m_Session, m_Session.Section("Layout " & m_Section.GetValue("ActiveLayout")))
        End Get
    End Property

    Public Sub ChangeActiveLayout(ByVal number As Integer)
        If m_Session.SectionsNamed("Layout " & number).Count = 0 Then
            Throw New ArgumentException("The project has no layout " & number & ".")
        End If
        m_Section.SetValue("ActiveLayout", CStr(number))
        m_Session.Save()
    End Sub
End Class

Public Class AttributeTypes
    Private ReadOnly m_Types As List(Of String())

    Friend Sub New(ByVal types As List(Of String()))
        m_Types = types
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return m_Types.Count
        End Get
    End Property

    ''' <summary>1-based.</summary>
    Public ReadOnly Property Item(ByVal index As Integer) As AttributeType
        Get
            Return New AttributeType(m_Types(index - 1)(0), m_Types(index - 1)(1))
        End Get
    End Property
End Class

Public Class AttributeType
    Public ReadOnly Property ID As String
    Public ReadOnly Property Name As String

    Friend Sub New(ByVal id As String, ByVal name As String)
        Me.ID = id
        Me.Name = name
    End Sub
End Class

Public Class AllplLayout
    Private ReadOnly m_Session As Session
    Private ReadOnly m_Section As SessionSection

    Friend Sub New(ByVal session As Session, ByVal section As SessionSection)
        m_Session = session
        m_Section = section
    End Sub

    Public ReadOnly Property Number As Integer
        Get
            Return CInt(m_Section.Title.Substring("Layout ".Length))
        End Get
    End Property

    Public Property Name As String
        Get
            Return m_Section.GetValue("Name")
        End Get
        Set(ByVal value As String)
            m_Section.SetValue("Name", value)
        End Set
    End Property

    Public Property Label As String
        Get
            Return m_Section.GetValue("Label")
        End Get
        Set(ByVal value As String)
            m_Section.SetValue("Label", value)
        End Set
    End Property

    Public Property HierarchyCode As String
        Get
            Return m_Section.GetValue("HierarchyCode")
        End Get
        Set(ByVal value As String)
            m_Section.SetValue("HierarchyCode", value)
        End Set
    End Property

    Public Property RevIndex As String
        Get
            Return m_Section.GetValue("RevIndex")
        End Get
        Set(ByVal value As String)
            m_Section.SetValue("RevIndex", value)
        End Set
    End Property

    Public Property DisplayMode As String
        Get
            Return m_Section.GetValue("DisplayMode")
        End Get
        Set(ByVal value As String)
            m_Section.SetValue("DisplayMode", value)
        End Set
    End Property

    Public Property [Type] As String
        Get
            Return m_Section.GetValue("Type")
        End Get
        Set(ByVal value As String)
            m_Section.SetValue("Type", value)
        End Set
    End Property

    Public Property Originator As String
        Get
            Return m_Section.GetValue("Originator")
        End Get
        Set(ByVal value As String)
            m_Section.SetValue("Originator", value)
        End Set
    End Property

    Public Property CreationDate As Date
        Get
            Return Session.ParseDate(m_Section.GetValue("CreationDate"))
        End Get
        Set(ByVal value As Date)
            m_Section.SetValue("CreationDate", Session.FormatValue(value))
        End Set
    End Property

    Public ReadOnly Property Scales As String
        Get
            Return m_Section.GetValue("Scales")
        End Get
    End Property

    ''' <summary>The layout's 20 own items, 0-based.</summary>
    Public Property Item(ByVal index As Integer) As String
        Get
            Return m_Section.GetValue("Item." & index)
        End Get
        Set(ByVal value As String)
            m_Section.SetValue("Item." & index, value)
        End Set
    End Property

    Public Sub GetChecked(ByRef checkedDate As Date, ByRef checkedName As String)
        checkedDate = Session.ParseDate(m_Section.GetValue("CheckedDate"))
        checkedName = m_Section.GetValue("CheckedName")
    End Sub

    Public Sub SetChecked(ByVal checkedDate As Date, ByVal checkedName As String)
        m_Section.SetValue("CheckedDate", Session.FormatValue(checkedDate))
        m_Section.SetValue("CheckedName", checkedName)
    End Sub

    ''' <summary>
    ''' The alteration list: one "Alteration=" line an entry, its 11 fields divided by "|", handed
    ''' out as 11 parallel arrays in the order of the fields.
    ''' </summary>
    Public Sub GetAlteration(ByRef a1 As Object, ByRef a2 As Object, ByRef a3 As Object, ByRef a4 As Object, ByRef a5 As Object, ByRef a6 As Object,
                             ByRef a7 As Object, ByRef a8 As Object, ByRef a9 As Object, ByRef a10 As Object, ByRef a11 As Object)
        Dim entries As List(Of String()) = m_Section.Lines.FindAll(Function(l) SessionSection.IsKey(l, "Alteration"))
        Dim fields(10)() As String
        For f As Integer = 0 To 10
            fields(f) = New String(entries.Count - 1) {}
            For e As Integer = 0 To entries.Count - 1
                Dim parts As String() = entries(e)(1).Split("|"c)
                fields(f)(e) = If(f < parts.Length, parts(f).Trim(), "")
            Next
        Next
        a1 = fields(0) : a2 = fields(1) : a3 = fields(2) : a4 = fields(3) : a5 = fields(4) : a6 = fields(5)
        a7 = fields(6) : a8 = fields(7) : a9 = fields(8) : a10 = fields(9) : a11 = fields(10)
    End Sub

    Public Sub SetAlteration(ByVal a1 As Object, ByVal a2 As Object, ByVal a3 As Object, ByVal a4 As Object, ByVal a5 As Object, ByVal a6 As Object,
                             ByVal a7 As Object, ByVal a8 As Object, ByVal a9 As Object, ByVal a10 As Object, ByVal a11 As Object)
        Dim fields As Object() = {a1, a2, a3, a4, a5, a6, a7, a8, a9, a10, a11}
        m_Section.Lines.RemoveAll(Function(l) SessionSection.IsKey(l, "Alteration"))
        For e As Integer = 0 To UBound(a1)
            Dim entry(10) As String
            For f As Integer = 0 To 10
                entry(f) = Session.FormatValue(fields(f)(e))
            Next
            m_Section.Lines.Add({"Alteration", String.Join("|", entry)})
        Next
        m_Session.Save()
    End Sub

    Public Sub PaperSize(ByRef width As Double, ByRef height As Double)
        width = Val(m_Section.GetValue("PaperWidth"))
        height = Val(m_Section.GetValue("PaperHeight"))
    End Sub

    Public Sub ApplyAttributes()
        m_Session.Save()
    End Sub
End Class

Public Class AllplDocument
    Private ReadOnly m_Session As Session

    Friend Sub New(ByVal session As Session)
        m_Session = session
    End Sub

    Public Function [Select](ByVal filter As CadElementFilter) As CadElements
        Dim elements As New CadElements
        For Each section As SessionSection In m_Session.SectionsNamed(If(filter.Kind, "-"))
            elements.Add(If(filter.Kind = "Room", CObj(New Room(section)), New SmartSymbolInstance(section)))
        Next
        Return elements
    End Function

    ''' <summary>Draws nothing here.</summary>
    Public Sub ShowAll()
    End Sub

    Public ReadOnly Property CadUtility As CadUtility
        Get
            Return New CadUtility(m_Session)
        End Get
    End Property
End Class

Public Class CadUtility
    Private ReadOnly m_Session As Session

    Friend Sub New(ByVal session As Session)
        m_Session = session
    End Sub

    ''' <summary>
    ''' The file's first line names the ID attribute and then the attribute columns, divided by
    ''' tabs; each later line sets those attributes on the rooms and smart symbols whose ID
    ''' attribute has that line's first value.
    ''' </summary>
    Public Sub AVAImport(ByVal file As String)
        Dim lines As String() = IO.File.ReadAllLines(file, System.Text.Encoding.Default)
        Dim header As String() = lines(0).Split(ControlChars.Tab)
        Dim elements As List(Of SessionSection) = m_Session.SectionsNamed("Room")
        elements.AddRange(m_Session.SectionsNamed("SmartSymbol"))
        For Each line As String In lines.Skip(1)
            Dim values As String() = line.Split(ControlChars.Tab)
            For Each element As SessionSection In elements
                If element.GetValue("Attribute." & header(0)) <> values(0) Then Continue For
                For c As Integer = 1 To Math.Min(header.Length, values.Length) - 1
                    If header(c) <> "" Then element.SetValue("Attribute." & header(c), values(c))
                Next
            Next
        Next
        m_Session.Save()
    End Sub
End Class

Public Class CadElementFilter
    Friend Kind As String

    Public Sub SetFilterAllRooms()
        Kind = "Room"
    End Sub

    Public Sub SetFilterAllSmartSymbolInstances()
        Kind = "SmartSymbol"
    End Sub
End Class

Public Class CadElements
    Implements IEnumerable

    Private ReadOnly m_Elements As New List(Of Object)

    Friend Sub Add(ByVal element As Object)
        m_Elements.Add(element)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return m_Elements.Count
        End Get
    End Property

    ''' <summary>1-based.</summary>
    Public ReadOnly Property Item(ByVal index As Integer) As Object
        Get
            Return m_Elements(index - 1)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_Elements.GetEnumerator()
    End Function
End Class

''' <summary>An attribute of a room or smart symbol, as the programs read it late-bound.</summary>
Public Class ElementAttribute
    Public ReadOnly Property Name As String
    Public ReadOnly Property Value As String

    Friend Sub New(ByVal name As String, ByVal value As String)
        Me.Name = name
        Me.Value = value
    End Sub
End Class

Public Class Room
    Private ReadOnly m_Section As SessionSection

    Friend Sub New(ByVal section As SessionSection)
        m_Section = section
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return m_Section.GetValue("Name")
        End Get
    End Property

    Public ReadOnly Property [Function] As String
        Get
            Return m_Section.GetValue("Function")
        End Get
    End Property

    Public ReadOnly Property Attributes As List(Of ElementAttribute)
        Get
            Return ElementAttributes(m_Section)
        End Get
    End Property

    Friend Shared Function ElementAttributes(ByVal section As SessionSection) As List(Of ElementAttribute)
        Return section.WithPrefix("Attribute.").Select(Function(a) New ElementAttribute(a(0), a(1))).ToList()
    End Function
End Class

Public Class SmartSymbol
    Public ReadOnly Property Name As String

    Friend Sub New(ByVal name As String)
        Me.Name = name
    End Sub
End Class

Public Class SmartSymbolInstance
    Private ReadOnly m_Section As SessionSection

    Friend Sub New(ByVal section As SessionSection)
        m_Section = section
    End Sub

    Public ReadOnly Property SmartSymbol As SmartSymbol
        Get
            Return New SmartSymbol(m_Section.GetValue("Name"))
        End Get
    End Property

    Public ReadOnly Property Attributes As List(Of ElementAttribute)
        Get
            Return Room.ElementAttributes(m_Section)
        End Get
    End Property
End Class

Public Class AllplService
    Public Property Name As String

    ''' <summary>Runs the service in the open session, which records its name under [Services].</summary>
    Public Sub Execute()
        Dim session As New Session()
        session.Section("Services").Lines.Add({"Executed", Name})
        session.Save()
    End Sub
End Class
