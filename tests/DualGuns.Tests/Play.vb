<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One game in the host program, started as the program starts it, with commands typed into it.
''' </summary>
Public Class Play
    Private ReadOnly output As New StringWriter
    Public ReadOnly Session As Host.Session
    ''' <summary>What the game printed while the scripts started.</summary>
    Public ReadOnly Started As String

    ''' <summary>
    ''' Starts from settings files that hold only ini, unless keep asks for those of the last game.
    ''' </summary>
    Public Sub New(Optional ini As String = Nothing, Optional episode As GameEpisode = GameEpisode.GTAIV, Optional keep As Boolean = False)
        If Not keep Then
            For Each oldIni In Directory.GetFiles("scripts", "*.ini")
                File.Delete(oldIni)
            Next
            If ini IsNot Nothing Then File.WriteAllText("scripts/DualGuns.ini", ini.Replace("|", vbLf))
        End If
        Session = New Host.Session(output, episode)
        Started = Run()
    End Sub

    ''' <summary>Types the commands and returns what they printed.</summary>
    Public Function Run(ParamArray commands() As String) As String
        For Each typed In commands
            Session.Run(typed)
        Next
        Dim printed = output.ToString()
        output.GetStringBuilder().Clear()
        Return printed
    End Function

    Public ReadOnly Property Hero As Ped
        Get
            Return Engine.Player.Character
        End Get
    End Property

    Public Function Peds() As List(Of Ped)
        Return Session.Peds
    End Function

    Public Function LeftHand(owner As Ped) As GTA.Object
        Return Engine.Entities.OfType(Of GTA.Object)().FirstOrDefault(Function(o) o.AttachedTo = owner AndAlso o.AttachedBone = Bone.Left_Hand)
    End Function

    Public Function Settings() As String
        Return File.ReadAllText("scripts/DualGuns.ini")
    End Function
End Class
