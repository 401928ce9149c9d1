Imports System.Net
Imports System.Text
Imports telroZo.Common
Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The eMedworks link window: asks the eMedworks system for a patient's data by TAJ number
    ''' and shows the answer. The address is the ConfigString of the Config row whose ConfigPar
    ''' starts with 'eMedWorksConf' (ResourceName the configuration's name); the request is a
    ''' plain HTTP GET of "address?taj=NNNNNNNNN" whose reply text is shown. The patient button
    ''' raises <see cref="SearchForPatient"/>.
    ''' </summary>
    Partial Public Class MedworksComm
        Inherits Form

        Private ReadOnly _Address As String
        Private ReadOnly _TAJ As New TextBox With {.Width = 110}
        Private ReadOnly _Answer As New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Both}

        ''' <summary>Asks the program for a patient (the handler returns it in the nedEventArgs).</summary>
        Public Event SearchForPatient As EventHandler

        ''' <summary>
        ''' The window of the eMedworks configuration <paramref name="name"/> (Nothing: the first
        ''' one); <paramref name="patient"/> (a Person, or Nothing) is asked for at once.
        ''' </summary>
        Public Sub New(name As String, patient As Object)
            Dim c = NucleusApplication.NucleusApp.DBConn.DBClient
            _Address = CStr(If(c.RunParametricScalar("SELECT TOP(1) ConfigString FROM Config WHERE ConfigPar LIKE 'eMedWorksConf%' AND (@N='' OR ResourceName=@N) ORDER BY ConfigPar", "@N", If(name, "")), "")).Trim()
            Text = "eMedworks rendszerillesztés" & If(String.IsNullOrEmpty(name), "", " - " & name)
            Size = New Size(700, 500)
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 34}
            Dim pat As New Button With {.Text = "Páciens...", .AutoSize = True}
            Dim ask As New Button With {.Text = "Lekérdezés", .AutoSize = True}
            bar.Controls.AddRange({New Label With {.Text = "TAJ:", .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)}, _TAJ, pat, ask})
            Controls.Add(_Answer)
            Controls.Add(bar)
            AddHandler pat.Click, AddressOf AskPatient
            AddHandler ask.Click, Sub() Query()
            Dim p = TryCast(patient, Person)
            If p IsNot Nothing Then
                _TAJ.Text = p.TAJ
                AddHandler Shown, Sub() Query()
            End If
        End Sub

        Private Sub AskPatient(sender As Object, e As EventArgs)
            Dim ne As New nedEventArgs(EventTypes.ButtonClick)
            RaiseEvent SearchForPatient(Me, ne)
            Dim p = TryCast(ne.Content, Person)
            If ne.Cancel OrElse p Is Nothing Then Return
            _TAJ.Text = p.TAJ
            Query()
        End Sub

        ''' <summary>Sends the TAJ number to eMedworks and shows the reply.</summary>
        Private Sub Query()
            Dim taj = _TAJ.Text.Replace(" ", "").Replace("-", "")
            If _Address = "" Then
                NucleusApplication.ShowWarrning(Text, "Nincs beállítva az eMedworks kapcsolat címe!", Me)
                Return
            End If
            If taj = "" Then Return
            Try
                Using wc As New WebClient With {.Encoding = Encoding.UTF8}
                    _Answer.Text = wc.DownloadString(_Address & If(_Address.Contains("?"), "&", "?") & "taj=" & Uri.EscapeDataString(taj)).Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf)
                End Using
            Catch ex As Exception
                _Answer.Text = ""
                NucleusApplication.ShowError(Text, "Az eMedworks rendszer nem érhető el: " & ex.Message, Me)
            End Try
        End Sub

    End Class

End Namespace
