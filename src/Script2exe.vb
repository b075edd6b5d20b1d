' Converts a Japanese patent rejection notice, supplied as text, into a draft response outline by
' running an embedded awk program through an external interpreter. Main quotes each argument as an
' input file operand for the interpreter, and copies any redirected console input into a Shift_JIS
' temp file appended as the last operand. It then starts the interpreter with "-f -", streams the
' whole program into its stdin, closes stdin and waits. The awk program uses flags to track which
' section of the notice each line is in, and accumulates counters, arrays and buffers across
' lines. Its END block writes the outline to a file named from the application number and drafting
' date, and the temp file is deleted afterwards.
Imports System.IO
Imports System.Reflection
Imports System.Diagnostics
Imports System.Text

Class Script2exe
	Public Shared Sub Main(ByVal args() As String)
		' Appears only in the error text shown when the interpreter cannot be run.
		Const interpreterVersion As String = " {1.3.3 Adaptation for MBCS (P. yedoensis R28) by SUZUKI Taro} "
		' "-f -" makes the interpreter read its program from standard input, so the script
		' streamed below must be complete before any input file is read.
		Dim params As String = " -f - "
		Dim interpreter As String

		interpreter = "mawk.exe"
		' With no arguments nothing is added, so the only input file is the temp file, if one is
		' created.
		If args.Length() = 0 Then
		Else
			For Each str As String In args
				' Each argument becomes a separately quoted operand with inner quotes
				' backslash-escaped, e.g. a"b becomes "a\"b".
				params &= " """ & str.Replace("""", "\""") & """"
			Next
		End If

		Dim psi As New ProcessStartInfo(interpreter)
		psi.Arguments = params
		psi.UseShellExecute = False
		' Standard input is redirected because it carries the program text, not the notice.
		psi.RedirectStandardInput = True
		Dim tfile As String = Nothing
		Dim proc As Process = Nothing

		' The interpreter's stdin is taken by the program, so piped notice text is moved into a
		' file instead.
		If Console.IsInputRedirected Then
			tfile = Path.GetTempFileName()
			' The text is saved in Shift_JIS, the multibyte encoding the full-width characters in
			' the program's patterns are matched against.
			Dim enc As Encoding = Encoding.GetEncoding("Shift_JIS")
			Dim sw As New StreamWriter(tfile, False, enc)
			sw.Write(Console.In.ReadToEnd())
			sw.Close()
			' The temp path goes after any user arguments, so it is read as the last input file.
			psi.Arguments += " """ & tfile & """"
		End If

		Dim myname As String = Path.GetFileName(Reflection.Assembly.GetExecutingAssembly().Location)

		Try
			proc = Process.Start(psi)
			' The awk program starts here; the lines beginning with # are awk comments and do
			' nothing.
			proc.StandardInput.WriteLine("########2021/10/27#######")
proc.StandardInput.WriteLine("# remarks.exe V3")
proc.StandardInput.WriteLine("# To make remarks outline")
proc.StandardInput.WriteLine("#########################")
proc.StandardInput.WriteLine("BEGIN{")
proc.StandardInput.WriteLine("")
' rghead matches a ground heading such as "１．（新規性）": an optional number or letter, dots or spaces,
' then a bracketed label of two or more characters. bkhead matches a numbered citation item such
' as "１．". proj matches a statute reference such as "特許法第２９条第１項第３号".
proc.StandardInput.WriteLine("rghead=""^[ 　]*[0-9０-９A-ZＡ-Ｚ]*[\.． 　]*[\(（]..+[\)）]"";")
proc.StandardInput.WriteLine("bkhead=""^[ 　]*[0-9０-９A-ZＡ-Ｚ]+[\.． 　]+"";")
proc.StandardInput.WriteLine("proj=""特許法[第条項号柱書の０-９及びおよ]+[０-９条項号柱書]"";")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("#########")
proc.StandardInput.WriteLine("")
' rgcnt counts grounds, bkcnt counts cited documents, tcount counts the grounds that the current
' detail block applies to, and okflag marks an open "no rejection found" paragraph.
proc.StandardInput.WriteLine("rgcnt=0;")
proc.StandardInput.WriteLine("bkcnt=0;")
proc.StandardInput.WriteLine("tcount=0;")
proc.StandardInput.WriteLine("okflag=0;")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("}")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("{")
' Lines made only of rules, "P", digits, dots and spaces are skipped as page separators or page
' numbers.
proc.StandardInput.WriteLine("	if($0~/^[─―－ P0-9\.]*$/) next;")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("	if($0~/^[ 　]*特許出願の番号/){")
' The label and the following spaces are removed, so ganban keeps only the number and can be used
' in the output file name.
proc.StandardInput.WriteLine("		gsub(/^[ 　]*特許出願の番号[ 　]+/,"""")")
proc.StandardInput.WriteLine("		ganban=$0;")
proc.StandardInput.WriteLine("#		print ganban;")
proc.StandardInput.WriteLine("	}")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("	if($0~/^[ 　]*起案日/){")
proc.StandardInput.WriteLine("		gsub(/^[ 　]*起案日[ 　]+/,"""")")
proc.StandardInput.WriteLine("		kianbi=$0;")
' Inner spaces are removed from the date as well, since kianbi also goes into the file name.
proc.StandardInput.WriteLine("		gsub(/[ 　]+/,"""",kianbi);")
proc.StandardInput.WriteLine("#		print kianbi;")
proc.StandardInput.WriteLine("	}")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("########################")
' rgflag state: 1 inside the grounds list, 2 on the "記" line, 3 in the detail section after it, 0
' once the citation list or the no-rejection marker is reached.
proc.StandardInput.WriteLine("	if($0~/^[ 　]+理由[ 　]*/){ ")
proc.StandardInput.WriteLine("		rgflag=1;")
proc.StandardInput.WriteLine("#		print $0;")
proc.StandardInput.WriteLine("	}")
proc.StandardInput.WriteLine("	if($0~/^[ 　]+記[ 　]*/) {")
proc.StandardInput.WriteLine("		rgflag=2;")
proc.StandardInput.WriteLine("#		print $0;")
proc.StandardInput.WriteLine("	}")
proc.StandardInput.WriteLine("#########################")
proc.StandardInput.WriteLine("	if($0~/^[ 　＜]*引用文献等一覧[＞ 　]*/){ ")
proc.StandardInput.WriteLine("		docflag=1;")
proc.StandardInput.WriteLine("#		print $0;")
proc.StandardInput.WriteLine("		rgflag=0;")
proc.StandardInput.WriteLine("	}")
proc.StandardInput.WriteLine("	if($0~/^[ 　＜]*先行技術文献調査結果の記録[＞ 　]*|^[ 　]*（注）法律又は/) {")
proc.StandardInput.WriteLine("		docflag=2;")
proc.StandardInput.WriteLine("		rgflag=0;")
proc.StandardInput.WriteLine("#		print $0;")
proc.StandardInput.WriteLine("	}")
proc.StandardInput.WriteLine("###########################")
' This check runs before the marker test below, so the marker line is stored only once; lines are
' then added until one ends with "。".
proc.StandardInput.WriteLine("	if(okflag==1){")
proc.StandardInput.WriteLine("		okbuf= okbuf $0;")
proc.StandardInput.WriteLine("		if(match($0,/.*。$/)) okflag=0;")
proc.StandardInput.WriteLine("	}")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("	if($0~/＜拒絶の理由を発見しない請求項＞/) {")
proc.StandardInput.WriteLine("		rgflag=0;")
proc.StandardInput.WriteLine("		okflag=1;")
proc.StandardInput.WriteLine("		okbuf = $0 ""\n""")
proc.StandardInput.WriteLine("#		print $0;")
proc.StandardInput.WriteLine("	}")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("###############適用条文文献抽出##################")
' In the detail section, each claim or citation line is filed under the grounds named by the most
' recent "●理由…について" heading.
proc.StandardInput.WriteLine("	if(rgflag==3){")
' With a single ground there are no such headings, so every line goes to ground 1.
proc.StandardInput.WriteLine("			if(rgcnt == 1){")
proc.StandardInput.WriteLine("				tcount=1;")
proc.StandardInput.WriteLine("				cindex[tcount]=1;")
proc.StandardInput.WriteLine("			}else if(match($0,/●理由.+について/)){")
proc.StandardInput.WriteLine("					tcount = 0;")
' Full-width digits are converted first because the loop below matches ASCII digits only.
proc.StandardInput.WriteLine("					$0 = z2h($0);")
proc.StandardInput.WriteLine("#print ""debug"" $0")
proc.StandardInput.WriteLine("				while(match($0,/理由[0-9]+/)){")
' The leading four positions are dropped, which is the width of 理由 when each of its two characters
' takes two bytes, so 理由12 leaves 12. sub then blanks out that match, so the loop finds the next
' ground.
proc.StandardInput.WriteLine("					cindex[++tcount]=substr(substr($0,RSTART,RLENGTH),5);")
proc.StandardInput.WriteLine("					sub(/理由[0-9]+/,"" "");")
proc.StandardInput.WriteLine("#print ""++++"",cindex[tcount]")
proc.StandardInput.WriteLine("				}")
proc.StandardInput.WriteLine("			}")
proc.StandardInput.WriteLine("			")
' Accepts only "・請求項" lists, "・引用文献" lists, or continuation lines of digits and separators; prose
' in the detail section is ignored.
proc.StandardInput.WriteLine("			if(match($0,/^((・請求項[０-９,，、　 －：]+)|(・引用文献[等０-９,，及および又または、　 －：]+)|([　 ]+[０-９,，、　 －]+))$/)){")
proc.StandardInput.WriteLine("")
' Each keyword is normalised to a single full-width space after it, and spaces before the colon
' are removed, so entries line up the same way.
proc.StandardInput.WriteLine("				sub(/請求項[　 ]*/,""請求項　"");")
proc.StandardInput.WriteLine("#				sub(/請求項　：/,""請求項："");")
proc.StandardInput.WriteLine("				sub(/引用文献[　 ]*/,""引用文献　"");")
proc.StandardInput.WriteLine("				sub(/引用文献　等/,""引用文献等"");")
proc.StandardInput.WriteLine("				sub(/引用文献等[　 ]*/,""引用文献等　"");")
proc.StandardInput.WriteLine("				gsub(/　+：/,""："");")
proc.StandardInput.WriteLine("			 for(i=1;i<=tcount;i++)")
' A citation line stays on the same output line as the preceding claim line. Any other line starts
' a new line, followed by the padding from space() that places a later citation in column 19.
proc.StandardInput.WriteLine(" 				if(match($0,/^・引用文献/)){")
proc.StandardInput.WriteLine(" 				 shinsa[cindex[i]] = shinsa[cindex[i]] space(shinsa[cindex[i]]) $0;")
proc.StandardInput.WriteLine(" 				}else{")
proc.StandardInput.WriteLine(" 					shinsa[cindex[i]] =  shinsa[cindex[i]] ""\n"" $0 space($0);")
proc.StandardInput.WriteLine(" 				}")
proc.StandardInput.WriteLine("			} ")
proc.StandardInput.WriteLine("	}")
proc.StandardInput.WriteLine("##################################")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("##########ground###############")
proc.StandardInput.WriteLine("	if(rgflag==1){")
' A new heading closes the previous ground, which gets its spaces removed and its statute
' reference appended. For example, "１．（新規性）" plus "…特許法第２９条第１項第３号…" gives "１．（新規性）特許法第２９条第１項第３号".
proc.StandardInput.WriteLine("		if(match($0,rghead)){")
proc.StandardInput.WriteLine("			GROUND[++rgcnt]=substr($0,RSTART,RLENGTH);")
proc.StandardInput.WriteLine("			rgbuf[rgcnt]= $0;")
proc.StandardInput.WriteLine("			gsub(/[ 　]+/,"""",GROUND[rgcnt])")
proc.StandardInput.WriteLine("#			print GROUND[rgcnt];")
proc.StandardInput.WriteLine("			####################")
proc.StandardInput.WriteLine("			gsub(/[ 　]+/,"""",rgbuf[rgcnt-1])")
proc.StandardInput.WriteLine("			match(rgbuf[rgcnt-1],proj);")
proc.StandardInput.WriteLine("			GROUND[rgcnt-1]=GROUND[rgcnt-1] substr(rgbuf[rgcnt-1],RSTART,RLENGTH);")
proc.StandardInput.WriteLine("#			print GROUND[rgcnt-1];")
proc.StandardInput.WriteLine("			####################")
proc.StandardInput.WriteLine("		}else{")
' Any other line in the grounds list is added to the body of the current ground.
proc.StandardInput.WriteLine("			rgbuf[rgcnt] = rgbuf[rgcnt] $0;")
proc.StandardInput.WriteLine("		}")
proc.StandardInput.WriteLine("	")
' The "記" line closes the last ground in the same way and moves to the detail state.
proc.StandardInput.WriteLine("	}else if(rgflag==2){")
proc.StandardInput.WriteLine("			gsub(/[ 　]+/,"""",rgbuf[rgcnt])")
proc.StandardInput.WriteLine("			match(rgbuf[rgcnt],proj);")
proc.StandardInput.WriteLine("			GROUND[rgcnt]=GROUND[rgcnt] substr(rgbuf[rgcnt],RSTART,RLENGTH);")
proc.StandardInput.WriteLine("#			print GROUND[rgcnt];")
proc.StandardInput.WriteLine("			rgflag=3;")
proc.StandardInput.WriteLine("	")
proc.StandardInput.WriteLine("	}")
proc.StandardInput.WriteLine("########## bunken ###############")
proc.StandardInput.WriteLine("	if(docflag==1){")
' Leading spaces are removed first, so bkhead's "^" can match numbered items that are indented.
proc.StandardInput.WriteLine("			gsub(/^[ 　]+/,"""")")
proc.StandardInput.WriteLine("		if(match($0,bkhead)){")
proc.StandardInput.WriteLine("			orgbk[++bkcnt] =$0;")
proc.StandardInput.WriteLine("			xx=substr($0,RSTART,RLENGTH);")
' The first dot becomes an opening bracket. For example, "１．文献X" is stored in bkbuf as
' "引用文献等１（文献X", while orgbk keeps the line as it was.
proc.StandardInput.WriteLine("			sub(/[\.．]/,""（"",xx);")
proc.StandardInput.WriteLine("			xx=""引用文献等"" xx;")
proc.StandardInput.WriteLine("			sub(bkhead,xx);")
proc.StandardInput.WriteLine("#			print $0;")
proc.StandardInput.WriteLine("			bkbuf[bkcnt]= $0;")
proc.StandardInput.WriteLine("			############################")
' The closing bracket of the previous item is added only when the next item starts, or when the
' list ends below.
proc.StandardInput.WriteLine("			bkbuf[bkcnt-1]= bkbuf[bkcnt-1] ""）"";")
proc.StandardInput.WriteLine("#			print ""+++"" bkbuf[bkcnt-1];")
proc.StandardInput.WriteLine("		}else{")
proc.StandardInput.WriteLine("			bkbuf[bkcnt] = bkbuf[bkcnt] $0;")
proc.StandardInput.WriteLine("			orgbk[bkcnt] = orgbk[bkcnt] $0;")
proc.StandardInput.WriteLine("		}")
proc.StandardInput.WriteLine("	")
' The list end adds the last bracket once; resetting docflag stops it from being added again on
' later lines.
proc.StandardInput.WriteLine("	}else if(docflag==2 && bkcnt > 0){")
proc.StandardInput.WriteLine("			bkbuf[bkcnt]= bkbuf[bkcnt] ""）"";")
proc.StandardInput.WriteLine("			docflag=0;")
proc.StandardInput.WriteLine("	")
proc.StandardInput.WriteLine("	}")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("#########################")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("}")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("END{")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("msg1= ""［１］拒絶理由の要旨\n　本願は"" kianbi ""起案の拒絶理由通知において、次の理由によって拒絶をすべきもの、と認定されました。\n""")
proc.StandardInput.WriteLine("msg2= ""\n［２］手続補正の趣旨(補正が新規事項を含まない旨の説明)\n　（ア）本出願人は、本意見書と同日に提出した手続補正書により、特許請求の範囲を補正しました。以下に補正後の特許請求の範囲を転記します。\n　なお、補正により変更された箇所を下線で示し、補正により変更された箇所の右に、出願当初の明細書等における記載箇所を示しましたように、当該補正は新規事項を追加するものではありません。\n\n\n\n　（イ）\n　（ウ）\n　（エ）\n\n""")
proc.StandardInput.WriteLine("msgk=""　これにより本願発明によれば例えば、\n　（ａ）(段落［００００］)\n　（ｂ）(段落［００００］)\n　（ｃ）(段落［００００］)\n　（ｄ）(段落［００００］)\n等の効果を奏するものです。\n""")
proc.StandardInput.WriteLine("#msg3= ""\n［３］手続補正の趣旨(補正が新規事項を含まない旨の説明)\n　（ア）上述の特許請求の範囲の補正において、補正により変更された下線箇所の末尾に出願当初の明細書等における記載箇所を示すように、今般の補正は新規事項を追加するものではありません。\n\n\n\n　（イ）\n　（ウ）\n　（エ）\n""")
proc.StandardInput.WriteLine("msg4= ""\n［３］引用文献等の説明\n""")
proc.StandardInput.WriteLine("msg45= ""本願発明が特許されるべき理由\n""")
proc.StandardInput.WriteLine("msg56= ""むすび\n　以上の説明から明らかなように、本願発明はもはや拒絶理由には該当せず、この出願の発明はこれを特許すべきものとする旨の査定を求めます。\n　　　　　　　　　　　　　　　　　　　　　　　　　　　（以　上）\n""")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("")
' The output file name combines the application number and the drafting date taken from the
' notice.
proc.StandardInput.WriteLine(" outname= ""【意見の内容】"" ganban ""-起案日-"" kianbi "".txt"";")
proc.StandardInput.WriteLine(" ")
' The first ">" creates or empties the file with a header; every later write goes through output()
' and is appended after it.
proc.StandardInput.WriteLine(" print ""【意見の内容】\n"" > outname; ## init.")
proc.StandardInput.WriteLine("")
' These summary lines go to the console, not to the file.
proc.StandardInput.WriteLine("print ""***** remarks.exe V3 2021/10/27 *****""")
proc.StandardInput.WriteLine("print ""出願番号 = "" ganban;")
proc.StandardInput.WriteLine("print ""起案日 = "" kianbi;")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("print ""拒絶理由の数 = "" rgcnt;")
proc.StandardInput.WriteLine("print ""引用文献の数 = "" bkcnt;")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("output(msg1);")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("	for(i=1;i<=rgcnt;i++){")
proc.StandardInput.WriteLine("		output(""　理由"" rgbuf[i]);")
' shinsa[i] holds the claim and citation lines collected for ground i, separated by newlines.
proc.StandardInput.WriteLine("		k=split(shinsa[i],sary,""\n"")")
proc.StandardInput.WriteLine("		for(j=1;j<=k;j++){")
' Trailing full-width padding is removed where a claim line was not followed by a citation line.
proc.StandardInput.WriteLine("			sub(/　+$/,"""",sary[j]);")
proc.StandardInput.WriteLine("			 output(sary[j]);")
proc.StandardInput.WriteLine("		}")
proc.StandardInput.WriteLine("		output("""")")
proc.StandardInput.WriteLine("	}")
proc.StandardInput.WriteLine("output(okbuf);")
proc.StandardInput.WriteLine("")
' The citation list and its explanation section are written only when at least one document was
' found.
proc.StandardInput.WriteLine("if(bkcnt>=1){")
proc.StandardInput.WriteLine("	output(""\n　　　　＜引用文献等一覧＞"");")
proc.StandardInput.WriteLine("	for(i=1;i<=bkcnt;i++){")
proc.StandardInput.WriteLine("		output(orgbk[i]);")
proc.StandardInput.WriteLine("	} ")
proc.StandardInput.WriteLine("}")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("output(msg2);")
proc.StandardInput.WriteLine("#output(msg3);")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("###############")
proc.StandardInput.WriteLine("if(bkcnt>=1){")
proc.StandardInput.WriteLine("#print ""\n［４］引用文献等の説明\n""")
proc.StandardInput.WriteLine("	output(msg4);")
proc.StandardInput.WriteLine("	for(i=1;i<=bkcnt;i++){")
proc.StandardInput.WriteLine("#		print bkbuf[i] ""には、\nという技術が開示されております。\n""")
proc.StandardInput.WriteLine("		output(bkbuf[i] ""には、\nという技術が開示されております。\n"");")
proc.StandardInput.WriteLine("	} ")
proc.StandardInput.WriteLine("}")
proc.StandardInput.WriteLine("")
' Section numbers move down by one when there is no citation section: with no citations, the
' reasons section is ［３］ and the closing section is ［４］.
proc.StandardInput.WriteLine("	bango = bkcnt>=1 ? ""\n［４］"": ""\n［３］"";")
proc.StandardInput.WriteLine("	")
proc.StandardInput.WriteLine("#print bango ""本願発明が特許されるべき理由\n""")
proc.StandardInput.WriteLine("	output(bango msg45);")
proc.StandardInput.WriteLine("	for(i=1;i<=rgcnt;i++){")
proc.StandardInput.WriteLine("#		print rgbuf[i];")
proc.StandardInput.WriteLine("#		print ""●理由"" GROUND[i] ""違反について。\n\n""")
' Each ground gets a heading built from its stored label and statute reference.
proc.StandardInput.WriteLine("		output(""●理由"" GROUND[i] ""違反について。\n\n"");")
proc.StandardInput.WriteLine("	} ")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("	bango = bkcnt>=1 ? ""\n［５］"": ""\n［４］"";")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("#print bango ""むすび\n　以上の説明から明らかなように、本願発明はもはや拒絶理由には該当せず、特許査定されるべきものと思料します。\n""")
proc.StandardInput.WriteLine("	output(bango msg56);")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("#print ""　　　　　　　　　　　　　　　　　　　　　　　　　　　（以　上）\n""")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("}")
proc.StandardInput.WriteLine("")
proc.StandardInput.WriteLine("function output(s){")
proc.StandardInput.WriteLine("#	print s;")
proc.StandardInput.WriteLine("	print s >> outname;")
proc.StandardInput.WriteLine("}")
proc.StandardInput.WriteLine("")
' Converts full-width digits to ASCII digits one at a time; other characters are left unchanged.
proc.StandardInput.WriteLine("function z2h(m){")
proc.StandardInput.WriteLine("	gsub(""０"",""0"",m)")
proc.StandardInput.WriteLine("	gsub(""１"",""1"",m)")
proc.StandardInput.WriteLine("	gsub(""２"",""2"",m)")
proc.StandardInput.WriteLine("	gsub(""３"",""3"",m)")
proc.StandardInput.WriteLine("	gsub(""４"",""4"",m)")
proc.StandardInput.WriteLine("	gsub(""５"",""5"",m)")
proc.StandardInput.WriteLine("	gsub(""６"",""6"",m)")
proc.StandardInput.WriteLine("	gsub(""７"",""7"",m)")
proc.StandardInput.WriteLine("	gsub(""８"",""8"",m)")
proc.StandardInput.WriteLine("	gsub(""９"",""9"",m)")
proc.StandardInput.WriteLine("	return m;")
proc.StandardInput.WriteLine("}")
proc.StandardInput.WriteLine("")
' n, i and sp are declared as extra parameters so they act as local variables.
proc.StandardInput.WriteLine("function space(s,	n,i,sp){")
proc.StandardInput.WriteLine("	n=jlength(s);")
proc.StandardInput.WriteLine("#	i=17-n;")
proc.StandardInput.WriteLine("#	sp = """"")
' The padding starts with one full-width space and adds 18 − n more. For example, n = 10 gives 9
' spaces, reaching width 19; when n is 18 or more only one space is added.
proc.StandardInput.WriteLine("	i=19-1-n;")
proc.StandardInput.WriteLine("	sp = ""　""")
proc.StandardInput.WriteLine("	while(i-->0){")
proc.StandardInput.WriteLine("		sp= sp ""　"";")
proc.StandardInput.WriteLine("	}")
proc.StandardInput.WriteLine("	return sp;")
proc.StandardInput.WriteLine("}")

			' Closing stdin marks the end of the program text; until then the interpreter keeps
			' waiting for more program and reads no input.
			proc.StandardInput.Close()
			proc.WaitForExit()
		Catch ex As Exception
			' Any failure in starting the interpreter or writing to it is reported, together with
			' a note that the interpreter is required.
			Console.WriteLine(ex.Message)
			Console.Error.WriteLine(myname + "の実行には　" + interpreter + "　が必要です。")
			Console.Error.WriteLine(interpreter + interpreterVersion + " expected for this EXE.")
		End Try
		' This uses the same condition as the temp file's creation, so tfile is set whenever it is
		' deleted.
		If Console.IsInputRedirected Then
			My.Computer.FileSystem.DeleteFile(tfile)
		End If

	End Sub
End Class
