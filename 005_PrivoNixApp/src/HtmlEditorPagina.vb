''' <summary>
''' De ingebouwde WebView2-pagina: een klein balkje met de meest gangbare
''' knoppen, daaronder een contentEditable-vlak. Het communiceert heen en
''' weer met de besturing: bij iedere wijziging gaat de HTML via
''' window.chrome.webview.postMessage naar de besturing (zie CoreWebView2's
''' WebMessageReceived-gebeurtenis), en de besturing mag via ExecuteScriptAsync
''' de inhoud (zetHtml) en de veldenkeuze (zetVelden) zetten.
''' </summary>
Public Module HtmlEditorPagina
    ''' <summary>De in te bedden HTML: een klein balkje, een bewerkbaar vlak, en JS die de balk-knoppen
    ''' via document.execCommand laat werken. Velden kunnen via een vervolgkeuze worden ingevoegd
    ''' (door de besturing beschikbaar gesteld); wijzigingen gaan via
    ''' window.chrome.webview.postMessage terug, raadplegen/zetten via ExecuteScript.</summary>
    Public Const Html As String =
        "<!doctype html>" & vbLf &
        "<html lang=""nl""><head><meta charset=""utf-8"">" & vbLf &
        "<style>" & vbLf &
        "  :root { --lijn:#D5DBE1; --tekst:#1F2933; --zacht:#5B6470; --accent:#0A72C2; }" & vbLf &
        "  html, body { margin:0; height:100%; font-family: 'Segoe UI', Calibri, Arial, sans-serif; color:var(--tekst); background:#fff; }" & vbLf &
        "  .balk { display:flex; flex-wrap:wrap; gap:4px; padding:6px; border-bottom:1px solid var(--lijn); background:#F6F8FA; position:sticky; top:0; }" & vbLf &
        "  .balk button, .balk select, .balk input[type=color] { height:30px; min-width:30px; border:1px solid transparent; background:transparent; border-radius:6px;" & vbLf &
        "      font-size:13px; color:var(--tekst); cursor:pointer; padding:0 8px; }" & vbLf &
        "  .balk button:hover { background:#E9EEF3; border-color:var(--lijn); }" & vbLf &
        "  .balk button.aan { background:#DDEBF7; border-color:#9CC3E6; }" & vbLf &
        "  .balk select { border-color:var(--lijn); background:#fff; }" & vbLf &
        "  .balk input[type=color] { padding:2px; width:34px; }" & vbLf &
        "  .scheiding { width:1px; background:var(--lijn); margin:4px 4px; }" & vbLf &
        "  #vlak { padding:14px 16px; min-height:calc(100% - 60px); outline:none; font-family: Calibri, Arial, sans-serif; font-size:11pt; line-height:1.4; }" & vbLf &
        "  #vlak p { margin:0 0 8px 0; }" & vbLf &
        "  .veld { background:#FFF4D6; border-radius:3px; padding:0 2px; }" & vbLf &
        "</style></head>" & vbLf &
        "<body>" & vbLf &
        "<div class=""balk"" id=""balk"">" & vbLf &
        "  <button data-cmd=""bold"" title=""Vet (Ctrl+B)""><b>B</b></button>" & vbLf &
        "  <button data-cmd=""italic"" title=""Cursief (Ctrl+I)""><i>I</i></button>" & vbLf &
        "  <button data-cmd=""underline"" title=""Onderstrepen (Ctrl+U)""><u>U</u></button>" & vbLf &
        "  <span class=""scheiding""></span>" & vbLf &
        "  <select id=""blok"" title=""Soort tekst"">" & vbLf &
        "    <option value=""p"">Gewone tekst</option><option value=""h2"">Grote titel</option><option value=""h3"">Titel</option>" & vbLf &
        "  </select>" & vbLf &
        "  <select id=""grootte"" title=""Lettergrootte"">" & vbLf &
        "    <option value="""">Grootte</option><option value=""2"">Klein</option><option value=""3"">Normaal</option><option value=""4"">Groot</option><option value=""5"">Groter</option>" & vbLf &
        "  </select>" & vbLf &
        "  <input type=""color"" id=""kleur"" title=""Tekstkleur"" value=""#1F2933"">" & vbLf &
        "  <span class=""scheiding""></span>" & vbLf &
        "  <button data-cmd=""insertUnorderedList"" title=""Opsomming"">• Lijst</button>" & vbLf &
        "  <button data-cmd=""insertOrderedList"" title=""Genummerde lijst"">1. Lijst</button>" & vbLf &
        "  <button data-cmd=""justifyLeft"" title=""Links uitlijnen"">⯇</button>" & vbLf &
        "  <button data-cmd=""justifyCenter"" title=""Centreren"">≡</button>" & vbLf &
        "  <span class=""scheiding""></span>" & vbLf &
        "  <button id=""link"" title=""Link toevoegen"">Link</button>" & vbLf &
        "  <button data-cmd=""insertHorizontalRule"" title=""Lijn"">―</button>" & vbLf &
        "  <button data-cmd=""removeFormat"" title=""Opmaak wissen"">Opmaak wissen</button>" & vbLf &
        "  <span class=""scheiding""></span>" & vbLf &
        "  <select id=""velden"" title=""Een veld uit het document invoegen; bij het versturen wordt het ingevuld""><option value="""">Veld invoegen…</option></select>" & vbLf &
        "</div>" & vbLf &
        "<div id=""vlak"" contenteditable=""true""></div>" & vbLf &
        "<script>" & vbLf &
        "  const vlak = document.getElementById('vlak');" & vbLf &
        "  function meld(){ try { window.chrome.webview.postMessage(vlak.innerHTML); } catch(e) {} }" & vbLf &
        "  function zetHtml(h){ vlak.innerHTML = h || '<p><br></p>'; }" & vbLf &
        "  function haalHtml(){ return vlak.innerHTML; }" & vbLf &
        "  function zetVelden(lijst){" & vbLf &
        "    const s = document.getElementById('velden');" & vbLf &
        "    while (s.options.length > 1) s.remove(1);" & vbLf &
        "    for (const v of lijst) { const o = document.createElement('option'); o.value = v.code; o.textContent = v.code + ' – ' + v.uitleg; s.appendChild(o); }" & vbLf &
        "  }" & vbLf &
        "  function staat(){" & vbLf &
        "    for (const b of document.querySelectorAll('button[data-cmd]')) {" & vbLf &
        "      try { b.classList.toggle('aan', document.queryCommandState(b.dataset.cmd)); } catch(e) {}" & vbLf &
        "    }" & vbLf &
        "  }" & vbLf &
        "  document.querySelectorAll('button[data-cmd]').forEach(b => b.addEventListener('mousedown', e => {" & vbLf &
        "    e.preventDefault(); document.execCommand(b.dataset.cmd, false, null); staat(); meld();" & vbLf &
        "  }));" & vbLf &
        "  document.getElementById('blok').addEventListener('change', e => { vlak.focus(); document.execCommand('formatBlock', false, e.target.value); meld(); });" & vbLf &
        "  document.getElementById('grootte').addEventListener('change', e => { if (e.target.value) { vlak.focus(); document.execCommand('fontSize', false, e.target.value); meld(); } e.target.value=''; });" & vbLf &
        "  document.getElementById('kleur').addEventListener('input', e => { vlak.focus(); document.execCommand('foreColor', false, e.target.value); meld(); });" & vbLf &
        "  document.getElementById('link').addEventListener('mousedown', e => {" & vbLf &
        "    e.preventDefault(); const url = prompt('Adres van de link (https://… of mailto:…)', 'https://');" & vbLf &
        "    if (url) { document.execCommand('createLink', false, url); meld(); }" & vbLf &
        "  });" & vbLf &
        "  document.getElementById('velden').addEventListener('change', e => {" & vbLf &
        "    const v = e.target.value; if (!v) return; vlak.focus(); document.execCommand('insertText', false, v); e.target.value = ''; meld();" & vbLf &
        "  });" & vbLf &
        "  vlak.addEventListener('input', meld);" & vbLf &
        "  document.addEventListener('selectionchange', staat);" & vbLf &
        "  zetHtml('');" & vbLf &
        "</script>" & vbLf &
        "</body></html>"


    ''' <summary>De ingebouwde pagina, maar dan met Franse labels als de gebruikersinterface in
    ''' het Frans is; in het Nederlands blijft <see cref="Html"/> ongewijzigd.</summary>
    Public Function Pagina() As String
        ' For a Dutch interface the constant is handed back as is, and HtmlEditor.StartAsync loads
        ' it through NavigateToString; the other path below builds a new string by repeated
        ' substitution, so every Dutch phrase it looks for must match the constant character for
        ' character, including the bullet, the ellipsis and the spaces.
        If Not Vertaling.IsFrans Then Return Html

        ' De losse labels en titels rechtstreeks vervangen door hun vertaling.
        Dim fr = Html.Replace("<html lang=""nl"">", "<html lang=""fr"">")
        ' Each phrase is a visible label or tooltip from the toolbar markup above. Text inside the
        ' bold, italic and underline buttons (B, I, U) and the option values such as h2 or 4 are
        ' not in the list, so they stay as they are and the execCommand arguments keep working.
        ' Options that the script adds later through zetVelden never appear in this constant, so
        ' they are not affected.
        For Each zin In {"Vet (Ctrl+B)", "Cursief (Ctrl+I)", "Onderstrepen (Ctrl+U)", "Soort tekst", "Gewone tekst", "Grote titel", "Titel",
                       "Lettergrootte", "Grootte", "Klein", "Normaal", "Groot", "Groter", "Tekstkleur", "Opsomming", "• Lijst",
                       "Genummerde lijst", "1. Lijst", "Links uitlijnen", "Centreren", "Link toevoegen", "Link", "Lijn",
                       "Opmaak wissen", "Een veld uit het document invoegen; bij het versturen wordt het ingevuld", "Veld invoegen…"}
            ' v is the result of Vt for this phrase with the "editor" argument, and it takes the
            ' place of the Dutch text in both the tooltip and the label forms on the next line.
            Dim v = Vt(zin, "editor")
            ' Matching is bounded by delimiters, either title="…" with the whole attribute value
            ' or the text between a closing > and an opening <, so a short phrase does not touch a
            ' longer one that contains it. For example, "Link" replaces only >Link< in the link
            ' button, while its tooltip title="Link toevoegen" is handled by its own entry. In the
            ' same way, ">Titel<" hits only the h3 option and not "Grote titel". This is also why
            ' the order of the list does not matter for overlapping words like Groot, Grootte and
            ' Groter.
            fr = fr.Replace("title=" & """" & zin & """", "title=" & """" & v & """").Replace(">" & zin & "<", ">" & v & "<")
        Next
        Return fr.Replace("prompt('Adres van de link (https://… of mailto:…)'",
                       "prompt('" & Vt("Adres van de link (https://… of mailto:…)", "editor").Replace("'", "\'") & "'")
    End Function
End Module
