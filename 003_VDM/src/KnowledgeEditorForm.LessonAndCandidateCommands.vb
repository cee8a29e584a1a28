' Editor commands for repair lessons and learning candidates: each one reads the grid's current
' selection, changes the working lists or the selected object, saves through SaveScalarKnowledge,
' then rebuilds the working lists as clones of the _profile collections and re-renders the
' affected grids. Because each list is rebuilt from _profile after the save, the profile is the
' source of truth and the working lists are disposable copies. Promotion sends a candidate into
' Successful Queries or Repair Lessons, depending on its normalized kind. Option Compare Text
' makes the Select Case on that kind case-insensitive.
Option Compare Text

Imports DevExpress.XtraBars.Ribbon

Partial Public Class KnowledgeEditorForm
    Inherits RibbonForm

    ''' <summary>
    ''' Each command is Async only in form: the work runs synchronously and ends with an
    ''' already-completed await.
    ''' </summary>
    Private Async Function DeleteRepairLessonAsync() As Task
        Dim lesson = GetSelectedRepairLesson()
        If lesson Is Nothing Then
            ShowError("Select a repair lesson to delete.")
            Return
        End If

        ' Removes every lesson whose Id matches ignoring case, so entries with the same Id in
        ' different letter case all go together.
        _repairLessons.RemoveAll(Function(item) String.Equals(item.Id, lesson.Id, StringComparison.OrdinalIgnoreCase))
        SaveScalarKnowledge(False, False, True)
        StartBackgroundRetrievalIndexRefresh("Refreshing retrieval index after removing repair lesson knowledge.")
        ' Rebuilding from _profile discards any working-list change that the save did not carry
        ' into the profile.
        _repairLessons = _profile.RepairLessons.Select(Function(rule) ConnectionKnowledgeStore.CloneRepairLesson(rule)).ToList()
        RenderRepairLessons()
        BindSelectedRepairLesson()
        ' The logged values come from the lesson captured before the list rebuild, so they still
        ' describe the deleted entry.
        BridgitChatLogger.LogEvent("knowledge-editor", "reportbuilder.repair_lesson_deleted",
                                   New With {lesson.Id, lesson.LessonKind, lesson.AffectedTable, lesson.AffectedColumn}, _connectionName, BridgitChatType.ReportBuilder.ToString())
        Await Task.CompletedTask
    End Function

    Private Async Function ToggleDisableRepairLessonAsync() As Task
        Dim lesson = GetSelectedRepairLesson()
        If lesson Is Nothing Then
            ShowError("Select a repair lesson to disable or enable.")
            Return
        End If

        ' Toggles state: a lesson with a DisabledAtUtc timestamp is re-enabled and its reason
        ' cleared; otherwise it is stamped with the current UTC time and a fixed reason.
        If lesson.DisabledAtUtc.HasValue Then
            lesson.DisabledAtUtc = Nothing
            lesson.DisabledReason = ""
        Else
            lesson.DisabledAtUtc = Date.UtcNow
            lesson.DisabledReason = "Disabled from Knowledge editor."
        End If
        ' The selected lesson object is changed in place before this save, unlike delete, which
        ' edits the list.
        SaveScalarKnowledge(False, True, True)
        _repairLessons = _profile.RepairLessons.Select(Function(rule) ConnectionKnowledgeStore.CloneRepairLesson(rule)).ToList()
        RenderRepairLessons()
        BindSelectedRepairLesson()
        BridgitChatLogger.LogEvent("knowledge-editor", "reportbuilder.repair_lesson_disabled",
                                   New With {lesson.Id, lesson.DisabledAtUtc.HasValue, lesson.DisabledReason}, _connectionName, BridgitChatType.ReportBuilder.ToString())
        Await Task.CompletedTask
    End Function

    Private Async Function PromoteLearningCandidateAsync() As Task
        Dim candidate = GetSelectedLearningCandidate()
        If candidate Is Nothing Then
            ShowError("Select a learning candidate to promote.")
            Return
        End If
        ' A candidate counts as already promoted only when the state is "promoted" and a target id
        ' is set, so a "promoted" candidate with a blank target id can be promoted again.
        If String.Equals(candidate.State, "promoted", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.IsNullOrWhiteSpace(candidate.PromotionTargetId) Then
            ShowBusySafeMessage("This learning candidate is already promoted.")
            Return
        End If

        Dim promotionKind = ""
        Dim promotionId = ""
        Select Case ConnectionKnowledgeStore.NormalizeLearningCandidateKind(candidate.CandidateKind)
            Case "successful_query"
                Dim query = ConnectionKnowledgeStore.BuildSuccessfulQueryFromLearningCandidate(candidate)
                If query Is Nothing Then
                    ShowError("This candidate does not contain enough information to promote into Successful Queries.")
                    Return
                End If
                Dim promoted = ConnectionKnowledgeStore.UpsertSuccessfulQuery(_successfulQueries, query)
                promotionKind = "successful_query"
                ' A Nothing upsert result leaves promotionId empty instead of failing.
                promotionId = If(promoted?.Id, "")
                ' The lists are written into _profile before learning joins, because join learning
                ' reads and writes _profile directly.
                PersistListsIntoProfile()
                Dim joinRulesLearned = ConnectionKnowledgeStore.RecordLearnedJoinsFromSuccessfulQuery(_profile, promoted)
                If joinRulesLearned > 0 Then
                    ' The working join list is recopied only when at least one join rule was
                    ' learned, which keeps it in step with the profile before the save.
                    _joinRules = _profile.JoinRules.Select(Function(rule) ConnectionKnowledgeStore.CloneJoinRule(rule)).ToList()
                End If
            Case "repair_lesson"
                Dim lesson = ConnectionKnowledgeStore.BuildRepairLessonFromLearningCandidate(candidate, _connectionName, _connectionName)
                If lesson Is Nothing Then
                    ShowError("This candidate needs both failed SQL and corrected SQL before it can become a Repair Lesson.")
                    Return
                End If
                Dim promoted = ConnectionKnowledgeStore.UpsertRepairLesson(_repairLessons, lesson)
                ' A Nothing result is reported as repaired SQL that has not been validated with
                ' returned rows, and the candidate keeps its current state.
                If promoted Is Nothing Then
                    ShowError("This candidate could not be promoted because the repaired SQL has not been validated with returned rows.")
                    Return
                End If
                promotionKind = "repair_lesson"
                promotionId = promoted.Id
            ' Other kinds change nothing: the method returns before any state change or save.
            Case Else
                ShowError("This candidate type is review-only for now. Copy its test case JSON or dismiss it after review.")
                Return
        End Select

        ' These fields are set only after one of the two promotion branches succeeds;
        ' PromotionTargetKind and Id record where the candidate went.
        candidate.State = "promoted"
        candidate.PromotionTargetKind = promotionKind
        candidate.PromotionTargetId = promotionId
        candidate.LastObservedAtUtc = Date.UtcNow
        candidate.Notes = AppendLearningCandidateReviewNote(candidate.Notes, $"Promoted from Knowledge editor to {promotionKind}.")
        SaveScalarKnowledge(False, True, True)
        ' Every list the promotion could touch is recloned from _profile, so all grids show what
        ' was saved.
        _successfulQueries = _profile.SuccessfulQueries.Select(Function(query) ConnectionKnowledgeStore.CloneSuccessfulQuery(query)).ToList()
        _repairLessons = _profile.RepairLessons.Select(Function(lesson) ConnectionKnowledgeStore.CloneRepairLesson(lesson)).ToList()
        _joinRules = _profile.JoinRules.Select(Function(rule) ConnectionKnowledgeStore.CloneJoinRule(rule)).ToList()
        _learningCandidates = _profile.LearningCandidates.Select(Function(item) ConnectionKnowledgeStore.CloneLearningCandidate(item)).ToList()
        RenderJoinRules()
        RenderSuccessfulQueries()
        RenderRepairLessons()
        ' Passing the candidate's Id lets the re-rendered grid keep the same row in view.
        RenderLearningCandidates(candidate.Id)
        BindSelectedLearningCandidate()
        Await Task.CompletedTask
    End Function

    Private Async Function DismissLearningCandidateAsync() As Task
        Dim candidate = GetSelectedLearningCandidate()
        If candidate Is Nothing Then
            ShowError("Select a learning candidate to dismiss.")
            Return
        End If

        ' Dismissal changes only the state, timestamp and notes, and leaves any earlier promotion
        ' target fields as they were.
        candidate.State = "dismissed"
        candidate.LastObservedAtUtc = Date.UtcNow
        candidate.Notes = AppendLearningCandidateReviewNote(candidate.Notes, "Dismissed from Knowledge editor.")
        SaveScalarKnowledge(False, False, True)
        _learningCandidates = _profile.LearningCandidates.Select(Function(item) ConnectionKnowledgeStore.CloneLearningCandidate(item)).ToList()
        RenderLearningCandidates(candidate.Id)
        BindSelectedLearningCandidate()
        Await Task.CompletedTask
    End Function

    Private Async Function DeleteLearningCandidateAsync() As Task
        Dim candidate = GetSelectedLearningCandidate()
        If candidate Is Nothing Then
            ShowError("Select a learning candidate to delete.")
            Return
        End If

        ' Removal matches ids ignoring case, like the repair-lesson delete.
        _learningCandidates.RemoveAll(Function(item) String.Equals(item.Id, candidate.Id, StringComparison.OrdinalIgnoreCase))
        SaveScalarKnowledge(False, False, True)
        _learningCandidates = _profile.LearningCandidates.Select(Function(item) ConnectionKnowledgeStore.CloneLearningCandidate(item)).ToList()
        ' Nothing is passed because the deleted candidate's id no longer exists to reselect.
        RenderLearningCandidates(Nothing)
        BindSelectedLearningCandidate()
        Await Task.CompletedTask
    End Function

End Class
