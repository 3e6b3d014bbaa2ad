' Wraps one MetaDataValue XML element as a bindable view model, reading and writing its Value and
' Colour attributes directly, so Save returns the live, edited element. EditColourCommand opens a
' Windows Forms colour dialog seeded from the current Colour and writes back the chosen colour,
' which raises PropertyChanged for Colour.
Imports System.Xml.Linq
Class MetaDataValueViewModel
    Implements System.ComponentModel.INotifyPropertyChanged
    Dim MyXE As XElement
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Sub New(xe As XElement)
        MyXE = xe
    End Sub

    Sub New()
        ' Default element for a new value; its Colour string parses as alpha 0 with red, green and
        ' blue 255.
        MyXE = <MetaDataValue Colour="0 255 255 255" Value="VALUE"/>
    End Sub
    Function Save() As XElement
        Return MyXE
    End Function
    Property Value As String
        Get
            Return MyXE.@Value
        End Get
        Set(value As String)
            MyXE.@Value = value
        End Set
    End Property

    Public Overrides Function ToString() As String

        Return Value
    End Function

    Property Colour As System.Windows.Media.Color
        Get
            Try
                ' Colour is stored as four space-separated bytes in A R G B order; a missing
                ' attribute, too few parts or a part outside 0–255 all yield transparent black,
                ' the last two through the Catch.
                If MyXE.@Colour Is Nothing Then Return System.Windows.Media.Color.FromArgb(0, 0, 0, 0)
                Dim elts = MyXE.@Colour.Split(" ")

                Return System.Windows.Media.Color.FromArgb(Convert.ToByte(elts(0)), Convert.ToByte(elts(1)), Convert.ToByte(elts(2)), Convert.ToByte(elts(3)))
            Catch ex As Exception
                Return System.Windows.Media.Color.FromArgb(0, 0, 0, 0)
            End Try
        End Get
        Set(value As System.Windows.Media.Color)
            ' Written in the same A R G B order the getter parses, so a set followed by a get
            ' returns the same colour.
            MyXE.@Colour = value.A.ToString & " " & value.R.ToString & " " & value.G.ToString & " " & value.B.ToString
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Colour"))
        End Set
    End Property
    ReadOnly Property EditColourCommand As EditColourCommand
        Get
            Return New EditColourCommand
        End Get
    End Property
End Class

Class EditColourCommand
    Implements Windows.Input.ICommand

    Event CanExecuteChanged As EventHandler Implements Windows.Input.ICommand.CanExecuteChanged

    Public Function CanExecute(parameter As Object) As Boolean Implements Windows.Input.ICommand.CanExecute
        Return True
    End Function
    Sub Execute(parameter As Object) Implements Windows.Input.ICommand.Execute
        Dim mvv As MetaDataValueViewModel = TryCast(parameter, MetaDataValueViewModel)
        If Not mvv Is Nothing Then
            Dim dlg As New Windows.Forms.ColorDialog
            dlg.Color = Drawing.Color.FromArgb(mvv.Colour.A, mvv.Colour.R, mvv.Colour.G, mvv.Colour.B)
            Select Case dlg.ShowDialog
                Case Windows.Forms.DialogResult.OK
                    ' Only an OK result changes the value; cancelling leaves Colour and its
                    ' attribute untouched.
                    mvv.Colour = System.Windows.Media.Color.FromArgb(dlg.Color.A, dlg.Color.R, dlg.Color.G, dlg.Color.B)
            End Select
        End If

    End Sub
End Class
