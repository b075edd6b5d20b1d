' Starts the built remarks.exe with mono as its own process, as a user does: LANG=ja_JP.SJIS,
' the notice as Shift_JIS bytes, TMPDIR in a folder of the test's own.
Public Class RemarksTests
	Shared ReadOnly SJ As Encoding = GetShiftJis()
	''' <summary>
	''' Root is four folders above the test binaries and Config is the name of their parent folder;
	''' both are reused to find remarks.exe and the stub built under the same configuration.
	''' </summary>
	Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
	Shared ReadOnly Config As String = New DirectoryInfo(AppContext.BaseDirectory).Parent.Name
	''' <summary>
	''' An instance field, so with xUnit's new instance per test each test gets a fresh temporary
	''' folder, which also serves as TMPDIR and as the working directory.
	''' </summary>
	ReadOnly Work As String = Directory.CreateTempSubdirectory("remarks").FullName

	Shared Function GetShiftJis() As Encoding
		Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
		Return Encoding.GetEncoding("Shift_JIS")
	End Function

	' Runs remarks.exe in the work folder, with the stand-in mawk.exe first on PATH when withMawk.
	Function Run(withMawk As Boolean, stdin As String, ParamArray args() As String) As String()
		Dim psi As New ProcessStartInfo("mono") With {.WorkingDirectory = Work, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True, .StandardOutputEncoding = SJ, .StandardErrorEncoding = SJ}
		psi.ArgumentList.Add(Path.Combine(Root, "src", "bin", Config, "net48", "remarks.exe"))
		For Each a In args : psi.ArgumentList.Add(a) : Next
		psi.Environment("LANG") = "ja_JP.SJIS"
		psi.Environment("TMPDIR") = Work
		' Joined with ":" as on Unix, the stub's output folder comes first, so its mawk.exe is
		' found ahead of any other.
		If withMawk Then psi.Environment("PATH") = Path.Combine(Root, "stubs", "bin", Config, "net48") & ":" & psi.Environment("PATH")
		Using proc = Process.Start(psi)
			' Writing to the base stream sends the Shift_JIS bytes unchanged, bypassing the
			' writer's own encoding.
			proc.StandardInput.BaseStream.Write(SJ.GetBytes(stdin))
			proc.StandardInput.Close()
			' Standard error is drained in the background while standard output is read, so a full
			' pipe on either side cannot stall the child.
			Dim err = proc.StandardError.ReadToEndAsync()
			Dim out = proc.StandardOutput.ReadToEnd()
			proc.WaitForExit()
			Return {out, err.Result}
		End Using
	End Function

	Function Notice(name As String) As String
		Return File.ReadAllText(Path.Combine(Root, "tests", "data", name))
	End Function

	Function Outline(name As String) As String
		Return SJ.GetString(File.ReadAllBytes(Path.Combine(Work, name)))
	End Function

	''' <summary>
	''' Each search starts where the previous part was found, not after it, so parts must appear in
	''' order but may overlap: InOrder("ab", "ab", "a") passes.
	''' </summary>
	Shared Sub InOrder(text As String, ParamArray parts() As String)
		Dim at = 0
		For Each part In parts
			at = text.IndexOf(part, at, StringComparison.Ordinal)
			Assert.True(at >= 0, "missing, or out of order: " & part)
		Next
	End Sub

	<Fact>
	Sub NoMawkReportsItAndDeletesTheTempFile()
		Dim res = Run(False, Notice("one-ground.txt"))
		Assert.Contains("remarks.exeの実行には　mawk.exe　が必要です。", res(1))
		Assert.Contains("mawk.exe {1.3.3 Adaptation for MBCS (P. yedoensis R28) by SUZUKI Taro}  expected for this EXE.", res(1))
		' With TMPDIR pointing at Work, a leftover temporary file would show up here.
		Assert.Empty(Directory.GetFiles(Work, "tmp*.tmp"))
	End Sub

	<Fact>
	Sub OutlineFromStandardInput()
		Dim res = Run(True, Notice("two-grounds.txt"))
		InOrder(res(0), "出願番号 = 特願２０２０－１２３４５６", "起案日 = 令和３年４月５日", "拒絶理由の数 = 2", "引用文献の数 = 2")
		InOrder(Outline("【意見の内容】特願２０２０－１２３４５６-起案日-令和３年４月５日.txt"),
			"本願は令和３年４月５日起案",
			vbLf & "　理由１．（新規性）",
			vbLf & "・請求項　１" & New String("　"c, 14) & "・引用文献等　１" & vbLf,
			vbLf & "　理由２．（進歩性）",
			vbLf & "・請求項　１－３" & New String("　"c, 12) & "・引用文献等　１，２" & vbLf,
			"＜拒絶の理由を発見しない請求項＞" & vbLf & "　請求項４に係る発明については、現時点では、拒絶の理由を発見しない。",
			"＜引用文献等一覧＞" & vbLf & "１．特開２０１５－１１１１１１号公報" & vbLf & "２．特開２０１８－２２２２２２号公報",
			"［２］手続補正の趣旨",
			"［３］引用文献等の説明",
			"引用文献等１（特開２０１５－１１１１１１号公報）には、",
			"引用文献等２（特開２０１８－２２２２２２号公報）には、",
			"［４］本願発明が特許されるべき理由",
			"●理由１．（新規性）特許法第２９条第１項第３号違反について。",
			"●理由２．（進歩性）特許法第２９条第２項違反について。",
			"［５］むすび")
		Assert.Empty(Directory.GetFiles(Work, "tmp*.tmp"))
	End Sub

	<Fact>
	Sub OutlineFromFileArgument()
		File.WriteAllBytes(Path.Combine(Work, "notice.txt"), SJ.GetBytes(Notice("one-ground.txt")))
		Dim res = Run(True, "", "notice.txt")
		InOrder(res(0), "出願番号 = " & vbLf, "拒絶理由の数 = 1", "引用文献の数 = 0")
		' The notice has no application number, so the file name has the empty number right before
		' "-起案日-".
		Dim text = Outline("【意見の内容】-起案日-令和４年１０月３日.txt")
		InOrder(text,
			vbLf & "　理由（明確性）",
			vbLf & "・請求項　２，３" & vbLf,
			"［３］本願発明が特許されるべき理由",
			"●理由（明確性）特許法第３６条第６項第２号違反について。",
			"［４］むすび")
		Assert.DoesNotContain("引用文献等", text)
	End Sub
End Class
