Imports Cost.知识库.AI成本测算

Namespace AiTests

''' <summary>The matching rules the AI 成本测算 job rests on: spec constraints, rule precheck, pipeline thresholds.</summary>
<Collection("Ai")>
Public Class MatchingRuleTests

    <Fact>
    Public Sub SpecConstraintEngineBuiltInCasesAllPass()
        ' The report lists each built-in case and a pass/total line.
        Dim report = SpecConstraintEngine.VerifyDefaults()
        Assert.DoesNotContain("[FAIL]", report)
        Assert.Contains("通过 12 / 总计 12", report)
    End Sub

    <Theory>
    <InlineData("φ50-φ80", "diameter", 50.0, 80.0)>
    <InlineData("DN80-100(含100)", "diameter", 80.0, 100.0)>
    <InlineData("宽0.5-0.7m(含0.7m)", "width", 500.0, 700.0)>
    Public Sub SpecConstraintEngineParsesRanges(spec As String, key As String, low As Double, high As Double)
        Dim constraint = SpecConstraintEngine.ParseConstraint(spec)
        Assert.True(constraint.IsParsed, spec)
        Assert.Equal(key, constraint.Key)
        Assert.Equal("range", constraint.Op)
        ' "宽0.5-0.7m" gives 500 and 700, so metre values are stored in millimetres. The "(含…)"
        ' note leaves the bounds unchanged.
        Assert.Equal(low, constraint.ValueMin.Value, 3)
        Assert.Equal(high, constraint.ValueMax.Value, 3)
    End Sub

    <Fact>
    Public Sub SpecConstraintEngineRangeEndsFollowTheInclusionNote()
        ' Bill specs are parsed in the pipe context, so "DN80" reads as a diameter.
        Dim pipe80 = SpecConstraintEngine.ParseBillSpec("DN80", SpecConstraintEngine.SpecContextKind.Pipe)
        Dim pipe100 = SpecConstraintEngine.ParseBillSpec("DN100", SpecConstraintEngine.SpecContextKind.Pipe)
        ' Without a note a range is [min, max); "(含max)" makes it (min, max].
        Assert.True(SpecConstraintEngine.Evaluate(pipe80, SpecConstraintEngine.ParseConstraint("DN80-100")).IsSatisfied)
        Assert.True(SpecConstraintEngine.Evaluate(pipe100, SpecConstraintEngine.ParseConstraint("DN80-100")).IsViolated)
        Assert.True(SpecConstraintEngine.Evaluate(pipe80, SpecConstraintEngine.ParseConstraint("DN80-100(含100)")).IsViolated)
        Assert.True(SpecConstraintEngine.Evaluate(pipe100, SpecConstraintEngine.ParseConstraint("DN80-100(含100)")).IsSatisfied)
        ' A wildcard spec fits any bill; an unparsed bill is unknown, never violated.
        Assert.True(SpecConstraintEngine.Evaluate(pipe80, SpecConstraintEngine.ParseConstraint("各种规格")).IsSatisfied)
        ' An empty bill spec carries no size to compare.
        Dim unknown = SpecConstraintEngine.Evaluate(SpecConstraintEngine.ParseBillSpec("", SpecConstraintEngine.SpecContextKind.Pipe), SpecConstraintEngine.ParseConstraint("DN≤50"))
        Assert.False(unknown.IsSatisfied OrElse unknown.IsViolated)
    End Sub

    <Fact>
    Public Sub SpecConstraintEngineReadsValveAsPipeNotOpening()
        ' 阀门 holds 门, yet a valve on a pipe is sized by its diameter.
        Dim ctx = SpecConstraintEngine.InferContext("法兰阀门", "管道 DN80")
        Assert.Equal(SpecConstraintEngine.SpecContextKind.Pipe, ctx)
        Assert.Equal(80.0, SpecConstraintEngine.ParseBillSpec("DN80", ctx).Diameter.Value, 3)
    End Sub

    ''' <summary>
    ''' Same name and unit for every damper; only the spec and the node path vary.
    ''' </summary>
    Private Shared Function Damper(spec As String, Optional nodePath As String = "暖通工程 / 风阀") As QuotaCandidate
        Return New QuotaCandidate() With {.Name = "70℃常开防火阀", .Spec = spec, .Unit = "个", .NodePath = nodePath}
    End Function

    <Fact>
    Public Sub RuleMatchEngineDecidesByPerimeterBand()
        Dim pool As New List(Of QuotaCandidate) From {
            Damper("周长≤2200mm"), Damper("周长2200-3600mm"), Damper("周长3600-5400mm(含5400mm)"),
            New QuotaCandidate() With {.Name = "镀锌钢板风管", .Spec = "δ=0.75", .NodePath = "暖通工程"}}

        ' 1000*900 → perimeter 3800: only the third band holds it.
        Dim unique = RuleMatchEngine.TryPrecheck(New BillRow() With {.Name = "70℃常开防火阀", .Spec = "1000*900"}, pool)
        Assert.Equal(RuleMatchEngine.RulePrecheckOutcome.UniqueMatch, unique.Outcome)
        ' Assert.Same checks that the result refers to the pool's own instance.
        Assert.Same(pool(2), unique.MatchResult.BestCandidate)

        ' 2000*1500 → perimeter 7000: every band is violated.
        Dim none = RuleMatchEngine.TryPrecheck(New BillRow() With {.Name = "防火阀 常开", .Spec = "2000*1500"}, pool)
        ' The name differs in word order from the pool's, yet the outcome is a Failure rather than
        ' NoDecision. Perimeter 2*(2000+1500) = 7000 is above the widest band's 5400.
        Assert.Equal(RuleMatchEngine.RulePrecheckOutcome.Failure, none.Outcome)
        Assert.True(none.MatchResult.NeedsManualReview)

        ' No size in the bill: the pool is only narrowed to the family.
        Dim narrowed = RuleMatchEngine.TryPrecheck(New BillRow() With {.Name = "70℃常开防火阀"}, pool)
        Assert.Equal(RuleMatchEngine.RulePrecheckOutcome.FilteredCandidates, narrowed.Outcome)
        ' The three dampers stay in the pool; the duct is dropped.
        Assert.Equal(3, narrowed.CandidatePool.Count)

        ' Candidates outside the family's node (暖通工程) are not part of it.
        Dim elsewhere = RuleMatchEngine.TryPrecheck(New BillRow() With {.Name = "70℃常开防火阀", .Spec = "1000*800"},
                                                    New List(Of QuotaCandidate) From {Damper("周长3600-5400mm", "给排水")})
        ' The only candidate sits under 给排水, so the precheck reaches no decision.
        Assert.Equal(RuleMatchEngine.RulePrecheckOutcome.NoDecision, elsewhere.Outcome)
    End Sub

    <Fact>
    Public Sub RuleMatchEngineGivesRainproofLouvreItsOwnFamily()
        Dim pool As New List(Of QuotaCandidate) From {
            New QuotaCandidate() With {.Name = "单层百叶风口", .Spec = "周长≤2000mm", .NodePath = "暖通工程"},
            New QuotaCandidate() With {.Name = "防雨百叶", .Spec = "周长≤2000mm", .NodePath = "暖通工程"}}

        ' 400*200 gives a perimeter of 1200, within ≤2000 for both candidates. The name alone
        ' picks the rainproof louvre.
        Dim rainproof = RuleMatchEngine.TryPrecheck(New BillRow() With {.Name = "防雨百叶风口", .Spec = "400*200"}, pool)
        Assert.Equal(RuleMatchEngine.RulePrecheckOutcome.UniqueMatch, rainproof.Outcome)
        Assert.Same(pool(1), rainproof.MatchResult.BestCandidate)
    End Sub

    <Fact>
    Public Sub RerankerReplyWithoutIndexIsNoMatch()
        Dim candidates As New List(Of QuotaCandidate) From {Damper("周长≤2200mm"), Damper("周长2200-3600mm")}
        ' A free-text reply with no candidate index yields a failed result with no best candidate.
        Dim reply = CType(AiHost.CallShared(GetType(SiliconFlowReranker).FullName, "ParseResponse",
                                            "两条候选都可能适用，请人工确认。", candidates), QuotaMatchResult)
        Assert.False(reply.IsSuccess)
        Assert.Null(reply.BestCandidate)
    End Sub

    <Fact>
    Public Sub PipelineFlagsReviewBelowThresholdAndFiltersUnits()
        AiHost.App()
        AiHost.StartAiServer()
        ' Two m2 floors and an m skirting, so unit filtering has something to separate.
        LibraryData.Save("装饰库.xlsx", "装饰工程", {"项目名称", "规格", "单位", "单价"},
                         {"PVC卷材地板", "2mm", "m2", "85"},
                         {"PVC卷材地板 踢脚", "2mm", "m", "25"},
                         {"橡胶卷材地板", "3mm", "m2", "120"})
        ' Invalidating makes the index rebuild from this library, not one saved by an earlier
        ' test.
        QuotaIndexStore.Invalidate()
        Dim bill As New BillRow() With {.Name = "PVC卷材地板", .Unit = "m2"}
        ' Semantic retrieval and the reranker are off.
        Dim settings As New AiMatchSettings() With {.ApiKey = "test-key", .UseSemanticRetrieval = False, .UseReranker = False}

        ' The stand-in judge's confidence grows with the text overlap (here about 0.9).
        settings.ConfidenceThreshold = 0.95
        Dim strict = QuotaMatchPipeline.Match(bill, settings)
        Assert.True(strict.IsSuccess, strict.ErrorMessage)
        Assert.Equal("PVC卷材地板", strict.BestCandidate.Name)
        ' The match succeeds, but its confidence is under the 0.95 threshold, so it is flagged for
        ' review.
        Assert.InRange(strict.Confidence, 0.6, 0.94)
        Assert.True(strict.NeedsManualReview)

        ' The same judgment comes from the cache and is re-judged against the new threshold.
        settings.ConfidenceThreshold = 0.3
        ' The same bill with a lower threshold is served from the cache, and review is decided
        ' afresh against 0.3.
        Dim relaxed = QuotaMatchPipeline.Match(bill, settings)
        Assert.True(relaxed.IsFromCache)
        Assert.False(relaxed.NeedsManualReview)

        ' With the unit enforced, no m/m2 mix-up: a bill in 个 finds nothing.
        settings.EnforceUnitMatch = True
        ' No candidate is in 个, so the match fails and is flagged.
        Dim wrongUnit = QuotaMatchPipeline.Match(New BillRow() With {.Name = "PVC卷材地板", .Unit = "个"}, settings)
        Assert.False(wrongUnit.IsSuccess)
        Assert.True(wrongUnit.NeedsManualReview)
        ' A bill in 米 still reaches the candidate whose unit is m.
        Dim rightUnit = QuotaMatchPipeline.Match(New BillRow() With {.Name = "PVC卷材地板 踢脚", .Unit = "米"}, settings)
        Assert.Equal("PVC卷材地板 踢脚", rightUnit.BestCandidate.Name)
    End Sub
End Class
End Namespace
