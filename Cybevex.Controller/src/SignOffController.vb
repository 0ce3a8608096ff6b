Imports Cybevex.Model
Imports Cybevex.Dal
Imports System.Data

Namespace Cybevex.Controller

    ''' <summary>
    ''' Maps SignOff rows from DataService into SignOff objects and forwards updates and deletes,
    ''' all on DbUtils.Conn.
    ''' </summary>
    Public Class SignOffController

        Public Shared Function GetSignOff(id As Integer) As SignOff
            Dim signOffInfo As SignOff = Nothing

            ' Only the first row is used, and Nothing is returned when no row matches id.
            Using dr As IDataReader = Dal.DataService.Instance.GetSignOff(DbUtils.Conn, id)
                If dr.Read Then
                    signOffInfo = New SignOff
                    signOffInfo.SignOffId = dr("Signoff_Id")
                    signOffInfo.UserId = dr("User_ID")
                    signOffInfo.Name = dr("Name")
                    signOffInfo.OtherDetail = dr("Other_Detail")
                End If
            End Using

            Return signOffInfo
        End Function

        Public Shared Function GetSignOffs(userId As Integer) As SignOffCollection
            Dim signOffs = New SignOffCollection
            ' Builds one SignOff per row for the given user, in reader order; no rows gives an
            ' empty collection, not Nothing.
            Using dr As IDataReader = Dal.DataService.Instance.GetSignOffs(DbUtils.Conn, userId)
                While dr.Read
                    Dim signOffInfo As New SignOff()
                    signOffInfo = New SignOff()
                    signOffInfo.SignOffId = dr("Signoff_Id")
                    signOffInfo.UserId = dr("User_ID")
                    signOffInfo.Name = dr("Name")
                    signOffInfo.OtherDetail = dr("Other_Detail")
                    signOffs.Add(signOffInfo)
                End While
            End Using

            Return signOffs
        End Function

        Public Shared Sub Update(signOffInfo As SignOff)
            ' Passes all four fields of signOffInfo, so callers should populate every field, not
            ' only the changed ones.
            Dal.DataService.Instance.UpdateSignOff(DbUtils.Conn, signOffInfo.SignOffId, signOffInfo.UserId, signOffInfo.Name, signOffInfo.OtherDetail)
        End Sub

        Public Shared Sub Delete(id As Integer)
            Dal.DataService.Instance.DeleteSignOff(DbUtils.Conn, id)
        End Sub

    End Class

End Namespace
