''' <summary>
''' Page functions that the program calls by name in the chat page and in the View Log page (Document.InvokeScript and
''' the on... handlers of the file, acknowledgement and seal markup it builds). Both designs' GetJS add them: the shared
''' part (file boxes, search highlighting, marking a message) to both pages, then the chat page's or the View Log's own part.
''' </summary>
Public NotInheritable Class PageScriptJS

    Public Shared Function GetJS(Optional isViewLog As Boolean = False) As String
        Return GetFileJS() & vbCrLf & GetSearchJS() & vbCrLf & GetSelectJS() & vbCrLf & If(isViewLog, GetViewLogJS(), GetChatJS())
    End Function

    ''' <summary>selectelement(id)/unselectelement(id) mark and unmark the element (class selected): the message being
    ''' forwarded in the chat page or the View Log, a row of the View Log's search result list.</summary>
    Public Shared Function GetSelectJS() As String
        Return "function selectelement(id) { var e = document.getElementById(id); if (e) e.className += ' selected'; }" & vbCrLf &
               "function unselectelement(id) { var e = document.getElementById(id); if (e) e.className = e.className.replace(/\s*selected/g, ''); }"
    End Function

    ''' <summary>A file box is the element whose id is the file's hash: its parts are found by class (status, sending,
    ''' receiving, accept, received, openfile, cancelled, downloadfile, retryfile, small_file, audio_file), its meter by
    ''' the id meter-ex_hash, its quick forward icon by qf_ and the saved message id. An image that fails to load shows
    ''' the file type's icon, which the page's markup names and which lies beside openfile.png. ellipsize cuts a reply's
    ''' quote to one line.</summary>
    Private Shared Function GetFileJS() As String
        Dim js As String = <string>
var FILEICONURI = '<%= HtmlHelper.EmbedImageToSourcePath(My.Resources.openfile, "openfile.png") %>';
var FILECANCELLEDTEXT = '<%= StringHelper.EscapeSingleQuotes(Modcommon.ChangeLanguageForText("Cancelled")) %>';
<![CDATA[
function getElementsByClassName(node, classname) {
  if (!node) return [];
  if (node.getElementsByClassName) return node.getElementsByClassName(classname);
  return node.querySelectorAll('.' + classname);
}
function ellipsize(el) {
  var brs = el.getElementsByTagName('br');
  while (brs.length > 0) brs[0].parentNode.replaceChild(document.createTextNode(' '), brs[0]);
  el.style.whiteSpace = 'nowrap';
  el.style.overflow = 'hidden';
  el.style.textOverflow = 'ellipsis';
}
function filepart(hash, classname) {
  return getElementsByClassName(document.getElementById(hash), classname)[0];
}
function showfilepart(hash, classname, display) {
  var part = filepart(hash, classname);
  if (part) part.style.display = display;
}
function setfilestatus(hash, text) {
  var status = filepart(hash, 'status');
  if (!status) return;
  status.innerText = text;
  status.style.display = text ? '' : 'none';
}
function showquickforward(savehash) {
  var qf = document.getElementById('qf_' + savehash);
  if (qf) qf.style.display = 'inline';
}
function isfileready(el) {
  var busy = ['receiving', 'accept', 'cancelled', 'downloadfile'];
  for (var i = 0; i < busy.length; i++) {
    var part = getElementsByClassName(el, busy[i])[0];
    if (part && part.style.display != 'none') return false;
  }
  return true;
}
function fileprogress(hash, progress) {
  var meter = document.getElementById('meter-ex_' + hash);
  if (!meter) return;
  var value = getElementsByClassName(meter, 'meter-value')[0];
  var text = getElementsByClassName(meter, 'meter-text')[0];
  if (value) value.style.width = progress + '%';
  if (text) text.innerText = progress + '%';
}
function filestatus(hash, status) {
  setfilestatus(hash, status);
}
function updatefilesize(hash, size) {
  var part = filepart(hash, 'filesize');
  if (part) part.innerText = size;
}
function updatedownloadfilestatus(hash, text) {
  setfilestatus(hash, text);
}
function acceptfile(hash) {
  showfilepart(hash, 'accept', 'none');
  showfilepart(hash, 'receiving', 'block');
}
function sentfile(hash, savehash) {
  showfilepart(hash, 'sending', 'none');
  setfilestatus(hash, '');
  showquickforward(savehash);
}
function filereceived(hash, savehash) {
  showfilepart(hash, 'receiving', 'none');
  showfilepart(hash, 'accept', 'none');
  setfilestatus(hash, '');
  showfilepart(hash, 'received', 'block');
  if (!filepart(hash, 'small_file') && !filepart(hash, 'audio_file')) showfilepart(hash, 'openfile', 'block');
  showquickforward(savehash);
}
function cancelsendingfile(hash) {
  showfilepart(hash, 'sending', 'none');
  setfilestatus(hash, FILECANCELLEDTEXT);
}
function cancelreceivingfile(hash) {
  showfilepart(hash, 'receiving', 'none');
  showfilepart(hash, 'accept', 'none');
  setfilestatus(hash, '');
  showfilepart(hash, 'cancelled', 'block');
}
function timeoutsendingfile(hash, text, canretry) {
  showfilepart(hash, 'sending', 'none');
  setfilestatus(hash, text);
  if (canretry == 1) showfilepart(hash, 'retryfile', 'block');
}
function timeoutreceivingfile(hash, text, candownload) {
  showfilepart(hash, 'receiving', 'none');
  showfilepart(hash, 'accept', 'none');
  setfilestatus(hash, text);
  if (candownload == 1) showfilepart(hash, 'downloadfile', 'block');
}
function showsmallimage(hash, path, w, h, issender, left, top, savehash) {
  var img = document.getElementById('s_' + hash);
  if (!img) return;
  img.src = path;
  img.width = w;
  img.height = h;
  img.parentNode.style.display = 'inline';
  showfilepart(hash, 'file_format', 'none');
  var open = filepart(hash, 'openfile');
  if (open && issender != 1) {
    open.style.top = top + 'px';
    open.style.left = left + 'px';
  }
}
function showaudiofile(hash, html) {
  var audio = filepart(hash, 'audio_file');
  if (!audio) return;
  audio.innerHTML = html;
  audio.style.display = 'inline';
  showfilepart(hash, 'file_format', 'none');
  showfilepart(hash, 'filename', 'none');
}
function receivershowaudiofile(hash, html) {
  showaudiofile(hash, html);
  var open = filepart(hash, 'openfile');
  if (open && open.className.indexOf('audio-open') == -1) open.className += ' audio-open';
}
function errorimage(img, iconname) {
  img.onerror = null;
  img.removeAttribute('width');
  img.removeAttribute('height');
  img.src = FILEICONURI.substring(0, FILEICONURI.lastIndexOf('/') + 1) + iconname;
}
function hoverfilepart(el, classname, isshow) {
  var part = getElementsByClassName(el, classname)[0];
  if (!part) return;
  if (isshow && part.style.display == 'none') {
    part.style.display = 'block';
    part.setAttribute('hovershown', '1');
  } else if (!isshow && part.getAttribute('hovershown') == '1') {
    part.style.display = 'none';
    part.removeAttribute('hovershown');
  }
}
function showfilename(el) {
  hoverfilepart(el, 'filename', true);
}
function hidefilename(el) {
  hoverfilepart(el, 'filename', false);
}
function showopenfolder(el) {
  if (isfileready(el)) hoverfilepart(el, 'openfile', true);
}
function hideopenfolder(el) {
  hoverfilepart(el, 'openfile', false);
}
function openreceivedfile(hash, url) {
  if (isfileready(document.getElementById(hash))) window.external.OpenReceivedFile(url);
}
function openordownloadfile(hash, url, key, createdtime, savehash, filename, fromname, sessionid, messageid, fileid, parentkey) {
  if (isfileready(document.getElementById(hash))) window.external.OpenOrDownloadFile(url, key, createdtime, savehash, filename, fromname, sessionid, messageid, fileid, parentkey);
}
]]></string>.Value
        Return js
    End Function

    ''' <summary>findit(text, forward, key, gallery) marks every match of the text (spans with the id highlight_span that
    ''' the program strips from edited messages) in the chat tab's messages or gallery, or in the whole View Log, steps
    ''' to the next (forward 1) or previous match and returns its index, -1 when there is none. The highlight count
    ''' kept before earlier messages load tells (isequalprevhighlightslength "1") whether they added no match.</summary>
    Private Shared Function GetSearchJS() As String
        Dim r = <js><![CDATA[
var HIGHLIGHTTEXT = '';
var HIGHLIGHTROOT = null;
var PREVHIGHLIGHTSLENGTH = 0;
function highlightnode(node, text) {
  var count = 0, next, i;
  if (node.nodeType == 3) {
    while (node && (i = node.nodeValue.toLowerCase().indexOf(text)) > -1) {
      var match = node.splitText(i);
      node = match.splitText(text.length);
      var span = document.createElement('span');
      span.id = 'highlight_span';
      span.className = 'highlight';
      span.style.backgroundColor = 'yellow';
      match.parentNode.replaceChild(span, match);
      span.appendChild(match);
      count++;
    }
    return count;
  }
  if (node.nodeType != 1 || node.id == 'highlight_span' || /^(script|style|textarea)$/i.test(node.tagName)) return 0;
  for (var child = node.firstChild; child; child = next) {
    next = child.nextSibling;
    count += highlightnode(child, text);
  }
  return count;
}
function highlightspans() {
  return HIGHLIGHTROOT ? HIGHLIGHTROOT.querySelectorAll('span.highlight') : [];
}
function sethighlight(spans, index) {
  for (var i = 0; i < spans.length; i++) {
    spans[i].className = 'highlight';
    spans[i].style.backgroundColor = 'yellow';
  }
  spans[index].className = 'highlight current';
  spans[index].style.backgroundColor = '#ff9632';
  spans[index].scrollIntoView();
}
function findit(text, forward, key, gallery) {
  var root = document.body;
  if (key) root = document.getElementById((String(gallery).toLowerCase() == 'true' ? 'gallery_' : 'overlay_') + key);
  if (!root || !text) return -1;
  text = text.toLowerCase();
  if (text != HIGHLIGHTTEXT || root != HIGHLIGHTROOT) {
    unhighlight();
    HIGHLIGHTTEXT = text;
    HIGHLIGHTROOT = root;
  }
  highlightnode(root, text);
  var spans = highlightspans();
  if (spans.length == 0) return -1;
  var current = forward == 1 ? -1 : spans.length;
  for (var i = 0; i < spans.length; i++) {
    if (spans[i].className.indexOf('current') > -1) current = i;
  }
  current = forward == 1 ? (current + 1) % spans.length : (current - 1 + spans.length) % spans.length;
  sethighlight(spans, current);
  return current;
}
function unhighlight() {
  var spans = document.querySelectorAll('span.highlight');
  for (var i = 0; i < spans.length; i++) {
    var parent = spans[i].parentNode;
    while (spans[i].firstChild) parent.insertBefore(spans[i].firstChild, spans[i]);
    parent.removeChild(spans[i]);
    if (parent.normalize) parent.normalize();
  }
  HIGHLIGHTTEXT = '';
  HIGHLIGHTROOT = null;
}
function setprevhighlightslength() {
  PREVHIGHLIGHTSLENGTH = highlightspans().length;
}
function resetprevhighlightslength() {
  PREVHIGHLIGHTSLENGTH = 0;
}
function isequalprevhighlightslength() {
  if (HIGHLIGHTROOT && HIGHLIGHTTEXT) highlightnode(HIGHLIGHTROOT, HIGHLIGHTTEXT);
  return highlightspans().length == PREVHIGHLIGHTSLENGTH ? '1' : '0';
}
]]></js>
        Return r.Value
    End Function

    ''' <summary>The chat page's own: acknowledgement bullets (a_, ab_ button, au_ list of who acknowledged), sealed
    ''' messages, the quote of the last reply, the text of a dragged message, the theme and the forwarded files to
    ''' fetch (comma-separated file hashes whose Download link is clicked).</summary>
    Private Shared Function GetChatJS() As String
        Dim r = <js><![CDATA[
function hideacknowledgementbutton(id) {
  var button = document.getElementById('ab_' + id);
  if (button) button.style.display = 'none';
}
function updateacknowledgement(id, oldclass, newclass) {
  var ack = document.getElementById('a_' + id);
  if (!ack) return;
  var imgs = ack.getElementsByTagName('img');
  for (var i = 0; i < imgs.length; i++) {
    imgs[i].className = imgs[i].className.replace(oldclass, newclass);
  }
}
function addackuser(id, user, time) {
  var pop = document.getElementById('au_' + id);
  if (!pop) return;
  var list = getElementsByClassName(pop, 'ack-list')[0];
  if (!list) return;
  var users = getElementsByClassName(list, 'ack-user');
  for (var i = 0; i < users.length; i++) {
    if (users[i].innerText == user) return;
  }
  var li = document.createElement('li');
  li.className = 'ack-item';
  li.innerHTML = "<span class='ack-user'></span><span class='ack-Date'></span>";
  li.firstChild.innerText = user;
  li.lastChild.innerText = time;
  list.appendChild(li);
  var count = getElementsByClassName(pop.parentNode, 'ack-user-cnt')[0];
  if (count) count.innerText = list.getElementsByTagName('li').length;
}
function hideackusers(id) {
  var pop = document.getElementById('au_' + id);
  if (pop) pop.style.display = 'none';
}
function inerthtmlafterelement(id, html) {
  var ele = document.getElementById(id);
  if (ele) ele.insertAdjacentHTML('afterend', html);
}
function removeseal(el, id) {
  var seal = el.tagName == 'IMG' ? el.parentNode : el;
  var msg = document.getElementById('c_' + id);
  if (msg) {
    if (msg.style.display == 'none') msg.style.display = '';
    var pres = msg.getElementsByTagName('pre');
    for (var i = 0; i < pres.length; i++) {
      if (pres[i].style.display == 'none') pres[i].style.display = '';
    }
  }
  if (seal.parentNode) seal.parentNode.removeChild(seal);
}
function ellipsizetextlastelement(classname) {
  var els = getElementsByClassName(document, classname);
  if (els.length > 0) ellipsize(els[els.length - 1]);
}
function getchatmessage(id) {
  var ele = document.getElementById(id);
  if (!ele) return '';
  var pre = ele.getElementsByTagName('pre')[0];
  return (pre || ele).innerText;
}
function setbodyclassname(classname) {
  document.body.className = classname;
}
function setthemeimage(url) {
  document.body.style.backgroundImage = url ? "url('" + url + "')" : 'none';
}
function autodownloadfile(hashes) {
  var list = hashes.split(',');
  for (var i = 0; i < list.length; i++) {
    var link = filepart(list[i], 'autodownloadfile');
    if (link) link.click();
  }
}
]]></js>
        Return r.Value
    End Function

    ''' <summary>The View Log's own: the quotes of replies, the star of an unstarred message, and the message a search
    ''' result opened (its first match becomes the current one).</summary>
    Private Shared Function GetViewLogJS() As String
        Return "function ellipsizetext(classname) { var els = getElementsByClassName(document, classname); for (var i = 0; i < els.length; i++) ellipsize(els[i]); }" & vbCrLf &
               "function hidestarredmessage(id) { var star = document.getElementById('sr_' + id); if (star) star.style.display = 'none'; }" & vbCrLf &
               "function selectsearchtext(id) { var msg = document.getElementById('c_' + id); if (!msg) return; var spans = highlightspans();" &
               " for (var i = 0; i < spans.length; i++) if (msg.contains(spans[i])) { sethighlight(spans, i); return; } msg.style.backgroundColor = '#ffffab'; }"
    End Function
End Class
