' Turns one plan's treatments into a run of JSON objects for the transactions array, in list order
' or sorted, by joining each PlanBehandeling's output with "}," separators. The run has no
' enclosing brackets, and its last object is left unclosed for the caller to close.
Imports System.Text

Public Class Plan
    Private _Id As Integer
    Private _StandaardLatenZien As Boolean
    Private _Behandelingen As List(Of PlanBehandeling)

    Public Property Id As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property


    Public Property StandaardLatenZien As Boolean
        Get
            Return _StandaardLatenZien
        End Get
        Set(value As Boolean)
            _StandaardLatenZien = value
        End Set
    End Property

    Public Property Behandelingen As List(Of PlanBehandeling)
        Get
            Return _Behandelingen
        End Get
        Set(value As List(Of PlanBehandeling))
            _Behandelingen = value
        End Set
    End Property


    Public Sub New()
        Me.Behandelingen = New List(Of PlanBehandeling)
    End Sub

    ''' <summary>
    ''' Returns an empty string when Behandelingen is empty.
    ''' </summary>
    Public Function ToJSONString(SortOrderMeldaVik As Boolean) As String
        Dim Result As String
        Dim bResult As New StringBuilder
        Dim bFirst As Boolean = False

        Dim sStep As String = "   "

        If SortOrderMeldaVik Then
            With bResult
                bFirst = False
                ' Sorts by ItemID ascending, then by Element descending as strings; OrderBy is
                ' stable, so full ties keep list order. Items (2,"11"), (1,"11"), (1,"21") come
                ' out as (1,"21"), (1,"11"), (2,"11").
                For Each Behandeling As PlanBehandeling In Me.Behandelingen.OrderBy(Function(p) p.ItemID).ThenByDescending(Function(p) p.Element)
                    If bFirst Then .AppendLine(sStep & sStep & sStep & "},")
                    .Append(Behandeling.ToJSONString)
                    bFirst = True
                Next
                bFirst = False
            End With

            Result = bResult.ToString
        Else
            With bResult
                bFirst = False
                For Each Behandeling As PlanBehandeling In Me.Behandelingen
                    If bFirst Then .AppendLine(sStep & sStep & sStep & "},")
                    .Append(Behandeling.ToJSONString)
                    bFirst = True
                Next
                bFirst = False
            End With
            Result = bResult.ToString
        End If

        Return Result

    End Function

End Class
