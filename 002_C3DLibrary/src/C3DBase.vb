Imports System.Xml.Linq

''' <summary>
''' Base of the entries of one parameter group (subjects, events, trajectories and so on). An entry
''' is the slot MyIndex = {block, element} in the group's parallel parameter lists, and it equals
''' its name, so Array.IndexOf(entries, label) finds it.
''' </summary>
Public MustInherit Class C3DBase
    Protected MyFile As C3DFile
    ''' <summary>
    ''' {0, -1} marks the placeholder returned for a miss; such an entry is not valid.
    ''' </summary>
    Protected MyIndex As Integer() = {0, -1}
    ''' <summary>
    ''' Read from the name parameter on first use while it is empty.
    ''' </summary>
    Protected MyName As String = ""
    Protected MyDataStillNeedsToBeRead As Boolean = False

    Protected Sub New(ByRef file As C3DFile, ByVal index As Integer(), ByVal dataStillNeedsToBeRead As Boolean)
        MyFile = file
        MyIndex = index
        MyDataStillNeedsToBeRead = dataStillNeedsToBeRead
    End Sub

    ''' <summary>
    ''' For new entries; the caller sets MyIndex once the entry's slots are added.
    ''' </summary>
    Protected Sub New(ByRef file As C3DFile)
        MyFile = file
    End Sub

    Friend MustOverride Function Clone(index As Integer()) As C3DBase

    Friend MustOverride Function GroupName() As String

    Protected MustOverride Function NameParamName() As String

    Protected MustOverride Function CreateXML() As XElement

    ''' <summary>
    ''' The name parameter of the group at MyIndex. Setting it writes the parameter, and the next
    ''' read takes it from there again.
    ''' </summary>
    Public Overridable Property Name As String
        Get
            If MyName = "" Then MyName = MyFile.GetParameterValue(GroupName, NameParamName, MyIndex, "").ToString()
            Return MyName
        End Get
        Set(value As String)
            MyFile.SetParameterValue(GroupName, NameParamName, value, MyIndex)
            MyName = ""
        End Set
    End Property

    Public ReadOnly Property IsValid As Boolean
        Get
            Return MyIndex(1) >= 0
        End Get
    End Property

    ''' <summary>
    ''' Entries without data of their own are valid over the whole file.
    ''' </summary>
    Public Overridable ReadOnly Property FirstValidFrame As Integer
        Get
            Return MyFile.StartFrame
        End Get
    End Property

    Public Overridable ReadOnly Property LastValidFrame As Integer
        Get
            Return MyFile.EndFrame
        End Get
    End Property

    ''' <summary>
    ''' Adds the entry's element, with its name as the first attribute, to parent. An entry whose
    ''' CreateXML gives Nothing is left out.
    ''' </summary>
    Friend Sub AddXML(ByRef parent As XElement)
        Dim x As XElement = CreateXML()
        If x Is Nothing Then Return
        parent.Add(New XElement(x.Name, New XAttribute("Name", Name), x.Attributes(), x.Nodes()))
    End Sub

    ''' <summary>
    ''' A String compares with the name; anything else only with the same instance.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If TypeOf obj Is String Then
            Return DirectCast(obj, String) = Name
        Else
            Return obj Is Me
        End If
    End Function
End Class
