' Builds the client-side script for a browser-hosted chat tab strip and returns it as one string
' for the host to load into its page. At call time GetChatTabsJS fills three script variables from
' server-side values, then appends a large fixed block of JavaScript. That JavaScript keeps each
' chat's tab, pane, body, member lists, gallery panel and badges in step by building element ids
' from a chat key. The functions report user actions to the host through window.external calls,
' and the host calls them to add, select, update and close chats. In the returned text, the
' horizontal scroll-tab script comes before this chat script.
Imports System.Web
Imports OM.Common
Imports System.IO

Partial Public Class BrowserChatTabs
  Implements IChatTabs
  ''' <summary>
  ''' Implements IChatTabs.GetChatTabsJS. The embedded expressions are evaluated again on each call.
  ''' So the close-button colour and the text that ChangeLanguageForText returns for "Members"
  ''' reflect the template and language in effect when the script is requested, not when the object
  ''' was created.
  ''' </summary>
  Public Function GetChatTabsJS() As String Implements IChatTabs.GetChatTabsJS
    ' The XML literal's .Value is its text content joined together. The three var lines before the
    ' CDATA section therefore receive the embedded values. Everything inside CDATA passes through
    ' unchanged, so the script can use <, > and & without XML escaping. The embedded values go
    ' inside single-quoted JavaScript strings as they are. closegccolor is the colour
    ' mouseoveroutclosecolor restores on mouse-out. memberkey is the suffix setgroupusercount
    ' writes after the member count; for example, five dname spans give "5 " followed by that
    ' text.
    Dim chattabsjs As String = <string>
                 var userScroll = true;   
                 var closegccolor = ' <%= FromColor(Template.CHAT_TAB_FORE_COLOR) %>';
                  var memberkey = '<%= ChangeLanguageForText("Members") %>';
               <![CDATA[
Element.prototype.remove = function () {
  this.parentElement.removeChild(this);
}


function deselectalltabs() {
  var tabs = getElementsByClassName(document, 'tab');
  for (var i = 0; i < tabs.length; i++) {
    tabs[i].className = tabs[i].className.replace('active', '');
  }
}
function deselectallchatpane() {
  var tabs = getElementsByClassName(document, 'chat-pane');
  for (var i = 0; i < tabs.length; i++) {
    //tabs[i].className = 'chat-pane'
    tabs[i].className = tabs[i].className.replace('active', '');
  }
}
function getactivechattabkey() {
	var tabs = getElementsByClassName(document, 'chat-pane');
	for (var i = 0; i < tabs.length; i++) {
		if (tabs[i].className.indexOf('active') > -1) {
			return tabs[i].id.replace('chat_', '');
		}
	}
}
function shownewmsgalerttohiddentab(key, isshow) {
  var tab = document.getElementById('htab_' + key);
  var alertele = getElementsByClassName(tab, 'tab-badge')[0];
  if (!alertele) return;
  if (isshow == 1) {
    alertele.className = 'tab-badge tab-badge-new';
    alertele.style.display = 'block';
  } else {
    alertele.className = 'tab-badge'
    alertele.style.display = 'none';
  }
  togglehiddenmoretabsalert();
}
function shownewmsgalert(key, isshow) {
  var tab = document.getElementById('tab_' + key);
  if(tab){

    if (tab.className.indexOf('active') > -1 && isshow == 1) {
      isshow = 0; //for active tab, no need to show notification alert
    }
    var alertele = getElementsByClassName(tab, 'tab-badge')[0];
    if(alertele){
      if (isshow ==1) {
        alertele.className = 'tab-badge tab-badge-new';
        alertele.style.display = 'block';
      } else {
        alertele.className = 'tab-badge'
        alertele.style.display = 'none';
      }
      if (isvisiblearea(key)==false) {
        //shownewmsgalerttohiddentab(key, isshow)
        var inactiveli = getinactivetab(key);
        if (inactiveli) {
          swapelements(inactiveli, tab);
          resizechattabs();
        } else {
          inactiveli = getinactivetabfromhiddenarea(key);
          if (inactiveli) {
            swapelements(inactiveli, tab);
            resizechattabs();
          }else{
            //shownewmsgalerttohiddentab(key, isshow)
            togglescrolltabsalert();
          }
        }
      }
      startbadge();
    }
  }
}
function addtab(key, html, isactive) {
  initscrolltab();
  var classname ='';
  //if(isactive ==1) {
    //classname='active';
  //}
  var par = document.getElementById('chattabs');
  var li = document.createElement("li");
  li.id = 'tab_' + key;
  li.className ='tab ' +classname;
  li.innerHTML = html;
   li.draggable=false;
  li.setAttribute("onmouseover", "javascript:showcloseicon('" + key + "', 1)");
  li.setAttribute("onmouseout", "javascript:showcloseicon('" + key + "', 0)");
  //li.setAttribute("ondrop", "javascript:dragleavenavtab(event)");
  var inactiveli;
  //if(checkhiddentabexists()){
//      inactiveli = getinactivetab(key);
    //}
  //par.appendChild(li);
  tabSet.addTab(li.outerHTML);
  li = document.getElementById('tab_' + key);
  //var scrollinner = getElementsByClassName(par, 'scroll_tab_inner')[0];
  if (isvisiblearea(key)==false) {
    inactiveli = getinactivetab(key);
  }
  if(isactive ==1) {
    deselectalltabs();
    deselectallchatpane();
  }
  if (inactiveli) {
    swapelements(inactiveli, li);
    var templi = li;
    li = inactiveli;
    inactiveli = templi;
  }
  if(isactive==1) {
    resizechattabs();
    selectchattab(key, 1);
  }else{
    if(par.getElementsByTagName("li").length >1){ //avoid first tab display alert icon
      shownewmsgalert(key, 1);
    }else{
      shownewmsgalert(key, 0);
    }
    resizechattabs();
  }
}
function checkdefaultgallerymenu(key) {
	var i=0;
	var par = document.getElementById('galleryinfo-' + key);
	var gallery = getElementsByClassName(par, 'mdropdown-content')[0];
	if (gallery) {
		var menus=gallery.getElementsByTagName("a");
		while(i<menus.length){
			menus[i].className =menus[i].className.replace('checkgallery','');
			if (menus[i].id=='2') {
				menus[i].className += ' checkgallery';
			}
			i++;
		}
	}
}
function stopgalleryscroll(key){
  var chatbody = document.getElementById('cb_' + key);
  if (chatbody){
  chatbody.style.position = 'fixed';
    chatbody.style.overflowY = "hidden"; 
  }
}
function togglegallery(key) {
  var par = document.getElementById('galleryinfo-' + key);
  if (!par) return;
	var chatbody = document.getElementById('cb_' + key);
  var tinfo = getElementsByClassName(chatbody, 'gallery-info')[0];
	var overlay = getElementsByClassName(chatbody, 'overlay')[0];
  var winwidth = (document.documentElement && document.documentElement.offsetWidth) || document.body.offsetWidth;
  var diff = winwidth - tinfo.offsetWidth;
  //if (diff > 450) {
    //var par11 = document.getElementById('overlay_' + key);
    //par11.style.marginRight = "250px";
  //} else {
    //var par12 = document.getElementById('overlay_' + key);
    //par12.style.marginRight = "0px";
  //} 
  //   var chatbody = document.getElementById('cb_' + key);
  //    const scrollY = chatbody.style.top;
  if (par.style.display != 'block') {
		par.style.width = "250px";
		par.style.display = 'block';
		overlay.style.marginRight = "250px";
		//  chatbody.style.position = 'fixed';
		// chatbody.style.overflowY = "hidden"; 
  } else {
    //  chatbody.style.position = '';
    //   chatbody.style.overflowY = "scroll"; 
    par.style.width = "0px";
    par.style.display = 'none';
    par.style.paddingLeft='0px';
    //var parr = document.getElementById('overlay_' + key);
    overlay.style.marginRight = "0px";
    splitter.options.panel1.style.removeProperty('margin-right');
    window.external.CloseGallery(key);
  }
}
function checkgalleryexists(key) {
  var par = document.getElementById('galleryinfo-' + key);
  if (!par) return false;
    if (par.style.width == '250px') {
       return true;
    } else {
        return false;
     }
}
function checkgallerynotfoundmessage(key) {
  return document.getElementById('gallerynot-' + key) ? true : false;
}
function hidegallerynotfoundmessage(key) {
  var ele = document.getElementById('gallerynot-' + key);
  if (!ele) return;
  if (ele.nextSibling && ele.nextSibling.tagName == 'BR') ele.nextSibling.remove();
  ele.remove();
}
function showgallerynotfoundmessage(key, html) {
  var gallerybody = document.getElementById('gallery_' + key);
  if (gallerybody) gallerybody.insertAdjacentHTML('beforeend', html);
}
function changegallerycaption(key,headername) {
  var par = document.getElementById('galleryinfo-' + key);
   if (!par) return false;
     var header = getElementsByClassName(par, 'header-name')[0];
            if ( headername === "") {
         header.innerText ='Media';
        } else {
         header.innerText = headername;
        }
        hidegallerychatmenu(key);
 }
function selectchattab(key, isnewtab) {
  try{
    if(!isnewtab){
      window.external.BeforeActiveChatTab();
    }
  }catch(err){
  }
  deselectalltabs();
  var tab = document.getElementById('tab_' + key);
  if(tab){
    tab.className = tab.className + ' active';
    if (!tab.getAttribute("re")) {
       tab.removeAttribute("re");
       window.external.MouseEnterChatTab(key);
     }
  }
  deselectallchatpane();
  var chatpane = document.getElementById('chat_' + key);
  if(chatpane){
    chatpane.className = chatpane.className + ' active';
  }
  shownewmsgalert(key, 0);
  resizegchatuserlist(key);
	setsplitterinitialize(key);
  window.external.ActiveChatTab(key);
	resetscroll(key);
  var chatbody = document.getElementById('cb_' + key);
  if (chatbody) {
    if (chatbody.onscroll) {
      chatbody.onscroll(event);
    }
  }
	hideusernotification();
}
function clickgallerydropdown(key,el){
	var i = 0;
	var par = document.getElementById('galleryinfo-' + key);
	var gallery = getElementsByClassName(par, 'mdropdown-content')[0];
	if (gallery) {
		var menus=gallery.getElementsByTagName("a");
		while(i<menus.length){
			menus[i].className = menus[i].className.replace("checkgallery","");
			//if  (menus[i].hasAttribute('checkgallery')) { 
			//	menus[i].setAttribute('checkgallery',  ' ');
			//}
			// menus[i].classList.remove('checkgallery');
			i++;
		}
	}
	//el.classList += ' checkgallery';
	el.className += ' checkgallery';
	window.external.SelectGalleryMenu(key,el.id);
	hidegallerychatmenu(key);
}
function hidegallerychatmenu(key){
	var par = document.getElementById('galleryinfo-' + key);
	var gallery = getElementsByClassName(par, 'mdropdown-content')[0];
	if (gallery) {
		gallery.style.display = 'none';
	}
}
function hidegallerymenu(){
var gallery = getElementsByClassName(document, 'mdropdown-content');
  if(gallery){
    for (var i=0; i<gallery.length; i++){
      var gallerym = gallery[i];
      if (gallerym.style.display=='block'){
        gallerym.style.display='none';
        break;
      }
    }
}
}
function showgallerydropdown(key){
  var par = document.getElementById('galleryinfo-' + key);
//alert(par.innerHTML);
var gallery = getElementsByClassName(par, 'mdropdown-content')[0];
if (gallery) {
 if (gallery.style.display != 'block') {
   gallery.style.display = 'block';
  } else {
   gallery.style.display = 'none';
 }
  }
}

function galleryscroll(key){
if (userScroll == false) {
 userScroll = true;
 return;
}

 var gallerybody = document.getElementById('gallery_' + key);
  if (gallerybody) {
  if ((gallerybody.scrollHeight - gallerybody.scrollTop) == (gallerybody.clientHeight)) {
 //if ((gallerybody.scrollHeight - gallerybody.scrollTop) <= (gallerybody.clientHeight + 100)) {
    //  if (gallerybody.scrollTop == 0) {
  //var spn = getElementsByClassName(gallerybody,'info')[0];
            var spns = getElementsByClassName(gallerybody, 'info');
          var spn = spns[spns.length - 1];
         if (spn && spn.style.display != 'none'){
         spn.click();
           }
 }
  }
}
function appendhtml(key, html) {
  var chatbody = document.getElementById('overlay_' + key);
  if (chatbody) {
      chatbody.insertAdjacentHTML('beforeend', html);
  }
}
function appendgalleryhtml(key, html) {
  var gallerybody = document.getElementById('gallery_' + key);
  if (gallerybody) {
        gallerybody.insertAdjacentHTML('afterbegin', html);
        galleryscrolltotop('gallery_' + key);
  }

}
function appendgalleryhtmlend(key, html) {
  var gallerybody = document.getElementById('gallery_' + key);
  if (gallerybody) {
         gallerybody.insertAdjacentHTML('beforeend', html);
          gallerybody.style.paddingLeft ="10px";
         gallerybody.style.paddingRight ="10px";
           //galleryscrolltotop('gallery_' + key);
  }

}

function insertgalleryhtml(key, html) {
  var gallerybody = document.getElementById('gallery_' + key);
  if (gallerybody) {
    gallerybody.innerHTML += html ;
     gallerybody.style.paddingLeft ="10px";
  gallerybody.style.paddingRight ="10px";
     //   gallerybody.insertAdjacentHTML('afterend', html);
  //  galleryscrolltobottombody('gallery_' + key);
   
  }
  }
function inserthtml(key, html) {
  var chatbody = document.getElementById('overlay_' + key);
  if (chatbody) {
    //chatbody.innerHTML = html + chatbody.innerHTML;
    chatbody.insertAdjacentHTML('afterbegin', html);
  }
}
function addbodycontainer(key, html) {
  var panels = document.getElementById('chat-panels');
  panels.innerHTML = panels.innerHTML + html;
	setsplitterinitialize(key);
  //document.body.innerHTML += html;
}
function setsplitterinitialize(key){
  try{
		var par = document.getElementById('cb_' + key);
		if(!par) return;
		var splitter = document.getElementById('ginfo-splitter_' + key);
		if(!splitter) return;
		var overlay = getElementsByClassName(par, 'overlay')[0];
		if(!overlay) return;
		var galleryinfo = getElementsByClassName(par, 'gallery-info')[0];
		if(!galleryinfo) return;
		splitterinit(splitter,overlay,galleryinfo,null,null,null,'vertical', 'fixed');
  }catch(err){
  }
}
function addloadimageinwebtab(key, path) {
  var img = document.createElement('img');
  img.id = 'topload';
  img.className = 'top_load';
  img.src = path;
  var chatbody = document.getElementById('overlay_' + key);
  chatbody.insertBefore(img, chatbody.firstChild);
}
function getnexttab(key) {
  var par = document.getElementById("chattabs");
  var lielements = getElementsByClassName(par, "tab");
  var li;
  var tabkey = 'tab_' + key;
  var nextkey='';
  if (lielements.length > 1){
    for (i = 0; i < lielements.length ; i++) {
      li = lielements[i];
      if (li.className.indexOf('tab') == -1) continue;
      if (tabkey == li.id) {
        break;
      }
    }
    if (i == 0) {
      i = i + 1;
    } else {
      i = i - 1;
    }
    nextkey = lielements[i].id.replace('tab_', '');
  }
  return nextkey;
}
function closechattab(key, isexternalcallback) {

var ele;
  var nexttab = getnexttab(key);
 /* ele = document.getElementById('chat_' + key); //remove body
  if (ele) ele.remove();
  ele = document.getElementById('tab_' + key); //remove tab
  if (ele) ele.remove();
  resizechattabs();*/
   if(isexternalcallback == 1) {
      window.external.CloseWebChat(key, nexttab);
  }
}
function closechattabheader(key) {
  var ele;
  //var nexttab = getnexttab(key);
  ele = document.getElementById('chat_' + key); //remove body
  if (ele) ele.remove();
  ele = document.getElementById('tab_' + key); //remove tab
  if (ele) ele.remove();
  resizechattabs();
  
}
function showgcusers(key) {
  var par = document.getElementById('chat_' + key);
  var name_panel = getElementsByClassName(par, 'name-panel')[0];
  var h_users = document.getElementById('gc_h_' + key);
  var v_users = document.getElementById('gc_v_' + key);
   var task_status = document.getElementById('gc_st_' + key);
  var arrow_image = getElementsByClassName(par, 'group-arrow')[0];
  var chat_body = document.getElementById('cb_' + key);
  //var chat_icons = document.getElementById('cti_' + key);

  if (h_users.className.indexOf("show") > -1) {
    if (task_status){
			task_status.className =task_status.className.replace("show", "hide");
    }
    h_users.className = h_users.className.replace("show", "hide");
    v_users.className = v_users.className.replace("hide", "show");
    name_panel.className = name_panel.className.replace("top", "left");
    arrow_image.src=arrow_image.src.replace("right_arrow_trans.png", "down_arrow_trans.png");
    chat_body.className = chat_body.className + ' panel-body-move';
    //chat_icons.style.display = 'none';
    showchattopicons(key, false);
		copyhuserstovusers(getElementsByClassName(h_users, 'user-list')[0],v_users);
  } else {
   if (task_status){
   task_status.className = task_status.className.replace("hide", "show");
   }
      h_users.className = h_users.className.replace("hide", "show");
    v_users.className = v_users.className.replace("show", "hide");
    name_panel.className = name_panel.className.replace("left", "top");
    arrow_image.src = arrow_image.src.replace("down_arrow_trans.png", "right_arrow_trans.png");
    chat_body.className = chat_body.className.replace("panel-body-move", "");
    //chat_icons.style.display = 'block';
    showchattopicons(key, true);
    resizeactivegchatuserlist();
  }
}
function copyhuserstovusers(h_users, v_users){
	if(v_users.getElementsByTagName("li").length > 0) return;
	var html = h_users.innerHTML;
	html = html.replace("user_online_new.png","s_online.png").replace("useroffline1.png","s_offline.png").replace("mobile_online_5.png","mobile_online_7.png").replace("mobile_offline_5.png","mobile_offline_7.png").replace("useridle4.png","s_idle.png");
	v_users.innerHTML = html;
	var lis =v_users.getElementsByTagName("li");
	for (var i=0;i<lis.length;i++){
		lis[i].className ='list';
	}
}
function showchattopicons(key, val){
  var gcname = document.getElementById('gc_n_' + key);
  var chat_icons = document.getElementById('cti_' + key);
  var ack  = getElementsByClassName(chat_icons, 'chat-ack')[0];
  var adduser = getElementsByClassName(chat_icons, 'chat-add-user')[0];
  var notification = getElementsByClassName(chat_icons, 'chat-notification')[0];
  var chatexit = getElementsByClassName(chat_icons, 'chat-exit')[0];
  var history = getElementsByClassName(chat_icons, 'chat-history')[0];
  var gallery = getElementsByClassName(chat_icons, 'chat-gallery')[0];
	var notificationparentclass = notification.parentNode.className;

  if(chat_icons)chat_icons.style.display = 'block';
  if(gcname) gcname.className = gcname.className.replace('name-icon', '');
  if(val){
    //if(ack)ack.className = ack.className.replace('hide', '');
    //if(notification)notification.className = notification.className.replace('hide', '');
		if( notificationparentclass=='' && notification)notification.className = notification.className.replace('hide', '');
    //if(chatexit)chatexit.className = chatexit.className.replace('hide', '');
    if(history)history.className = history.className.replace('hide', '');
    //if(gallery)gallery.className = gallery.className.replace('hide', '');
  }else{
    //if(ack)ack.className = ack.className + ' hide';
    //if(notification)notification.className = notification.className + ' hide';
		if (notificationparentclass == '' && notification) notification.className = notification.className + ' hide';
    //if(chatexit)chatexit.className = chatexit.className + ' hide';
    if(history)history.className = history.className + ' hide';
    //if(gallery)gallery.className = gallery.className + ' hide';
    if(gcname)gcname.className = gcname.className + ' name-icon';
  }
}
function addgroupuser(key, name, v_html, h_html) {
  var v_users = document.getElementById('gc_v_' + key);
  var h_users = document.getElementById('gc_h_' + key);
  var h_users_ul = getElementsByClassName(h_users, 'user-list')[0];
  
	if (v_users.getElementsByTagName("li").length > 0){
		var li = document.createElement("li");
		li.className = 'list';
		li.innerHTML = v_html;
		v_users.appendChild(li);
	}

  var li2 = document.createElement("li");
  li2.innerHTML = h_html;
  h_users_ul.appendChild(li2);
  resizegchatuserlist(key);
  //resizeactivegchatuserlist();
}
function clearaddgroupuser(key, v_html, h_html) {
  var v_users = document.getElementById('gc_v_' + key);
  var h_users = document.getElementById('gc_h_' + key);
  var h_users_ul = getElementsByClassName(h_users, 'user-list')[0];

  v_users.innerHTML = v_html;
  h_users_ul.innerHTML = h_html;
  setgroupusercount(key);
  resizeactivegchatuserlist();
}
function removegroupuser(key, name) {
  var v_users = document.getElementById('gc_v_' + key);
  var h_users = document.getElementById('gc_h_' + key);
  var h_users_ul = getElementsByClassName(h_users, 'user-list')[0];
  var v_user_spans = getElementsByClassName(v_users, 'dname');
  var h_user_spans = getElementsByClassName(h_users_ul, 'dname');

  for (var i = 0; i < v_user_spans.length; i++) {
    if (v_user_spans[i].innerText == name) {
      v_user_spans[i].parentNode.remove();
      break;
    }
  }
  for (var i = 0; i < h_user_spans.length; i++) {
    if (h_user_spans[i].innerText == name) {
      h_user_spans[i].parentNode.remove();
      break;
    }
  }
}
function finduserrowingroup(key, name) {
  //var v_users = document.getElementById('gc_v_' + key);
	var h_users = document.getElementById('gc_h_' + key);
	var h_users_ul = getElementsByClassName(h_users, 'user-list')[0];

	var h_user_spans = getElementsByClassName(h_users_ul, 'dname');
	var row = -1;

	for (var i = 0; i < h_user_spans.length; i++) {
		if (h_user_spans[i].innerText.toLowerCase().trim() == name.toLowerCase().trim()) {
			row = i;
			break;
		}
	}
	return row;
}
function getusercountingroup(key) {
	//var v_users = document.getElementById('gc_v_' + key);
	var h_users = document.getElementById('gc_h_' + key);
	var h_users_ul = getElementsByClassName(h_users, 'user-list')[0];

	var h_user_spans = getElementsByClassName(h_users_ul, 'dname');
	return h_user_spans.length;
}
function setgroupusercount(key) {
 
  var par = document.getElementById('chat_' + key);
  var user_count = getElementsByClassName(par, 'group-user-count')[0];
  user_count.innerHTML = getusercountingroup(key) + ' ' + memberkey;
}
function mouseoveroutimage(that,nimg){
var imgele = that.getElementsByTagName("img")[0];
 imgele.src = nimg;
}
function mouseoveroutclosecolor(that,mouseover){
if (mouseover == 'T'){
that.style.color='red';
}else{
that.style.color=closegccolor;
}
}
function mouseoveroutprevcolor(that,mouseover){
if (mouseover == 'T'){
that.style.color='#318ce7';
}else{
that.style.color='#555151';
}
}
function mouseovernotificationimage(that,nimg,nfimg){
var imgele = that.getElementsByTagName("img")[0];
 if (imgele.src.indexOf("Notifyon2.png") > -1  || imgele.src.indexOf("Notifyon2_b.png") > -1) {
  imgele.src = nimg;
 }else{
  imgele.src = nfimg;

 }
 }

function mouseoveroutdotimage(that,nimg){
 that.src = nimg;
}


var notifyTimer;
function togglenotification(key,notifyon,notifyoff) {
  var par = document.getElementById('cti_' + key);
  var notification = getElementsByClassName(par, 'chat-notification')[0];
  var img = notification.getElementsByTagName("img")[0];
  //var notifylabel = getElementsByClassName(par, "notify-label")[0];
  var notificationtxt;   
  if (img.src.indexOf("Notifyon2.png") > -1) {
    img.src = img.src.replace("Notifyon2.png", "Notifyoff2.png");
    //notifylabel.innerHTML = notifyoff;
    notificationtxt= notifyoff;
  } else {
    img.src = img.src.replace("Notifyoff2.png", "Notifyon2.png");
    //notifylabel.innerHTML =notifyon;
    notificationtxt= notifyon;
  }
  //notifylabel.style.display = 'block';
  //clearTimeout(notifyTimer);
  //notifyTimer = setTimeout(function () {
  // notifylabel.style.display = 'none';
  //}, 3000);
  shownotificationalert(key, notificationtxt);
  window.external.ToggleGroupChatNotification(key);
}
function setnottificationimage(key, img) {
  var par = document.getElementById('cti_' + key);
  var notification = getElementsByClassName(par, 'chat-notification')[0];
  var imgele = notification.getElementsByTagName("img")[0];
  imgele.src = img;
	if (img.indexOf('Notifyoff2.png') > -1) { //if notification off, display in main list
		var ul = par.getElementsByTagName("ul")[0];
		var moreli = imgele.parentNode;
		var moreul = moreli.parentNode;
		if (moreul.className == "ack-list") {
			var lielements = ul.getElementsByTagName("li");
			var li = document.createElement("li");
			li.innerHTML = moreli.innerHTML;
			li.className = moreli.className;
			li.setAttribute('onclick', moreli.getAttribute('onclick'));
      	li.setAttribute('onmouseover', moreli.getAttribute('onmouseover'));
        li.setAttribute('onmouseout', moreli.getAttribute('onmouseout'));
			ul.insertBefore(li, lielements[2]);
			moreli.style.display = 'none';
		}
	}
}
function shownotificationalert(key, text){
  var par = document.getElementById('cti_' + key);
  var notifylabel = getElementsByClassName(par, "notify-label")[0];
     
  notifylabel.innerHTML = text;
  notifylabel.style.display = 'block';
  clearTimeout(notifyTimer);
  notifyTimer = setTimeout(function () {
    notifylabel.style.display = 'none';
  }, 3000);
}
function exitgroupchat(key) {
  var ele;
  ele = document.getElementById('chat_' + key); //remove body
  if (ele) ele.remove();
  ele = document.getElementById('tab_' + key); //remove tab
  if (ele) ele.remove();
  window.external.ExitGroupChat(key);
}
function togglechattopicons(key, val, types) {
  var par = document.getElementById('cti_' + key);
  var adduser = getElementsByClassName(par, 'chat-add-user')[0];
  var notification = getElementsByClassName(par, 'chat-notification')[0];
  var chatexit = getElementsByClassName(par, 'chat-exit')[0];
  var display = 'block';
  var atypes = types.split(',');

  if (val == 0) display = 'none';
  for (var i = 0; i < atypes.length; i++) {
    switch (atypes[i]) {
      case "AddUser":
        adduser.style.display = display;
        break;
      case "Notify":
        notification.style.display = display;
        break;
      case "Exit":
        chatexit.style.display = display;
        break;
    }
  }
}
function hidetopmenuicons(){
  var topicons = getElementsByClassName(document, 'au_topicons');
  if(topicons){
    for (var i=0; i<topicons.length; i++){
      var topicon = topicons[i];
      if (topicon.style.display=='block'){
        topicon.style.display='none';
        break;
      }
    }
  }
}
function togglecontextmenu(key, id, top) {
  var menu = document.getElementById('au_' + id);
  if (!menu) return;
  if (menu.style.display == 'block') {
    menu.style.display = 'none';
    return;
  }
  hidetopmenuicons();
  menu.style.top = top + 'px';
  menu.style.display = 'block';
}
function hideremoveusermenu(){
  hidetopmenuicons();
  var removeusers = getElementsByClassName(document, 'gc-remove-user');
  var removeuser;
  if(!removeusers) return;
  for (var i=0; i<removeusers.length; i++){
    removeuser = removeusers[i];
    if (removeuser.style.display=='block'){
      removeuser.style.display='none';
      var par  = removeuser.parentNode;
      var span= getElementsByClassName(par, 'dname')[0];
      if(span){
        span.className= span.className.replace('selected','');
      }
      break;

    }
  }
}
function checkbodychat(ckey) {
  var cbody = document.getElementById('overlay_' + ckey);
  var ctext = cbody.innerText;
   if (ctext.trim() != "") {
    return false;
   }else{
        return true;
   }
  }
function showremoveusermenu(name, ckey, e, that) {
  e = window.event || e;
  var cbody = document.getElementById('cb_' + ckey);
  var ctext = cbody.innerText;
  var par = that.parentNode;
  var removeuser = getElementsByClassName(par, 'gc-remove-user')[0];
  if(!removeuser) return;
  if (ctext.trim() != "") {
    removeuser.style.display='none';
    return;
  }
  hideremoveusermenu();
  that.className.replace('selected','');
  if (e.button == 2) {
    removeuser.style.display='block';
    that.className = that.className + ' selected';
  } else {
    removeuser.style.display='none';
  } 
}
function removeuserclick(key, uname) {
  var v_users = document.getElementById('gc_v_' + key);
  var v_user_spans = getElementsByClassName(v_users, 'dname');
  var h_users = document.getElementById('gc_h_' + key);
  var h_users_ul = getElementsByClassName(h_users, 'user-list')[0];
  var h_user_spans = getElementsByClassName(h_users_ul, 'dname');
  for (var i = 0; i < h_user_spans.length; i++) {
      if (h_user_spans[i].innerText.toLowerCase().trim() == uname.toLowerCase().trim()) {
      h_user_spans[i].parentNode.remove();
      break;
    }
  }
  for (var i = 0; i < v_user_spans.length; i++) {
    if (v_user_spans[i].innerText.toLowerCase().trim() == uname.toLowerCase().trim()) {
      v_user_spans[i].parentNode.remove();
      setgroupusercount(key);
      window.external.RemoveUserChat(key,uname);
      break;
    }
  }
}
function removeuserchatroom(key, uname) {
  var v_users = document.getElementById('gc_v_' + key);
  var v_user_spans = getElementsByClassName(v_users, 'dname');
  var h_users = document.getElementById('gc_h_' + key);
  var h_users_ul = getElementsByClassName(h_users, 'user-list')[0];
  var h_user_spans = getElementsByClassName(h_users_ul, 'dname');
  for (var i = 0; i < h_user_spans.length; i++) {
      if (h_user_spans[i].innerText.toLowerCase().trim() == uname.toLowerCase().trim()) {
      h_user_spans[i].parentNode.remove();
      break;
    }
  }
  for (var i = 0; i < v_user_spans.length; i++) {
    if (v_user_spans[i].innerText.toLowerCase().trim() == uname.toLowerCase().trim()) {
      v_user_spans[i].parentNode.remove();
      setgroupusercount(key);
         break;
    }
  }
}
function movetonexttab(key){
  var tabs = getElementsByClassName(document, 'tab');
  for (var i = 0; i < tabs.length; i++) {
    if (tabs[i].id=='tab_' + key){
      if (tabs.length>=i+1){
        if (i+1==tabs.length){
          var ckey=tabs[0].id;
        }else{
          var ckey=tabs[i+1].id;
        }
        ckey=ckey.replace("tab_", "");
        activetab(ckey);
        break;
      }else{
        if (i-1<0){
            var ckey=tabs[tabs.length-1].id;
        }else{
          var ckey=tabs[i-1].id;
        }
        ckey=ckey.replace("tab_", "");
        activetab(ckey);
        break;
      }
    }
  }
}
function changegroupchattitle(key,chattitle) {
  setchatheader(key,chattitle);
  //var name_users = document.getElementById('gc_n_' + key);
  //name_users.innerText=chattitle;
  var tab = document.getElementById('tab_' + key);
  if(tab){
    var un = getElementsByClassName(tab, 'user-name')[0];
    un.innerText=chattitle;
  }
}
function setchatheader(key,chattitle) {
  var name_users = document.getElementById('gc_n_' + key);
  var span=name_users.getElementsByTagName("span")[0];
  //name_users.innerText=chattitle;
  span.innerText=chattitle;
	span.setAttribute('title',chattitle);
}
function getdiv(key,count) {
   var tab = document.getElementById('overlay_' + key);
   var dv= tab.getElementsByTagName("div")[count];
   return dv.id;
}
function getdivcount(key) {
 var chatbody = document.getElementById('overlay_' + key);
 var divcount=chatbody.getElementsByTagName("div").length;
 return divcount;
}

function changestatus(key,status) {
 var chatpane = document.getElementById('chat_' + key);
 var ustatuslabel = getElementsByClassName(chatpane, 'user-status-label')[0];
 ustatuslabel.innerHTML = status;
}
function getgroupchatusers(key) {
 	//var v_users = document.getElementById('gc_v_' + key);
	var h_users = document.getElementById('gc_h_' + key);
	var h_users_ul = getElementsByClassName(h_users, 'user-list')[0];

	var h_user_spans = getElementsByClassName(h_users_ul, 'dname');
	var users = '';
	for (var i = 0; i < h_user_spans.length; i++) {
		users = users + h_user_spans[i].innerText + ',';
	}
	if (users != '') {
		users = users.substr(0, users.length - 1);
	}
	return users;
}
function changeuserstatusingroup(key, name, h_img, v_img, voice) {
  var v_users = document.getElementById('gc_v_' + key);
  var h_users = document.getElementById('gc_h_' + key);
  var h_users_ul = getElementsByClassName(h_users, 'user-list')[0];
  var v_user_spans = getElementsByClassName(v_users, 'dname');
  var h_user_spans = getElementsByClassName(h_users_ul, 'dname');
  var img;

  for (var i = 0; i < v_user_spans.length; i++) {
    if (v_user_spans[i].innerText == name) {
      v_user_spans[i].parentNode.getElementsByTagName("img")[0].src = v_img;
      if (voice == 'V' || voice=='O' ) {
         v_user_spans[i].parentNode.getElementsByTagName("img")[0].style.width = '10px';
        v_user_spans[i].parentNode.getElementsByTagName("img")[0].style.height = '10px';
        }
        else {
         v_user_spans[i].parentNode.getElementsByTagName("img")[0].style.width = '7px';
        v_user_spans[i].parentNode.getElementsByTagName("img")[0].style.height = '7px';
        }
       
      break;
    }
  }
  for (var i = 0; i < h_user_spans.length; i++) {
    if (h_user_spans[i].innerText == name) {

      h_user_spans[i].parentNode.getElementsByTagName("img")[0].src = h_img;
      break;
    }
  }
}
function changenetworkicon(key, networkid, networkname) {
  var par = document.getElementById('chat_' + key);
  if (par) {
    var networkicon = getElementsByClassName(par, 'network-icon')[0];
    var networkclass = networkicon.className;
    for (var i=1;i<=16; i++){
      networkclass = networkclass.replace('network-' + i, '');
    }
    networkicon.className = networkclass + ' ' + 'network-' + networkid;
    networkicon.title = networkname;
  }
}
function userstatuschange(key, newstatus, tabstatusclassname, bodystatusclassname) {
  var par = document.getElementById('tab_' + key);
  if(par){
    var ustatus = getElementsByClassName(par, 'user-status')[0];
    ustatus.className = replaceuserstatus(ustatus.className, tabstatusclassname);
    var username = getElementsByClassName(par, 'user-name')[0];
    if(username){
      username.className = replaceuserstatus(username.className, tabstatusclassname);
    }
  }
  var chatpane = document.getElementById('chat_' + key);
  if(chatpane){
    ustatus = getElementsByClassName(chatpane, 'user-status')[0];
    ustatus.className = replaceuserstatus(ustatus.className, bodystatusclassname);
    var ustatuslabel = getElementsByClassName(chatpane, 'user-status-label')[0];
    ustatuslabel.innerHTML = newstatus;
  }
}
function replaceuserstatus(statusclass, statusclassname) {
  statusclass = statusclass.replace("useronline-icon", '');
  statusclass = statusclass.replace("useroffline-icon", '');
  statusclass = statusclass.replace("useridle-icon", '');
  statusclass = statusclass.replace("useronline-m-icon", '');
  statusclass = statusclass.replace("useroffline-m-icon", '');
  statusclass = statusclass + ' ' + statusclassname;
  return statusclass;
}
function checkfirstgroupchatuser(key,name) {
   var v_users = document.getElementById('gc_v_' + key);
   var h_users = document.getElementById('gc_h_' + key);
  var h_users_ul = getElementsByClassName(h_users, 'user-list')[0];
  var v_user_spans = getElementsByClassName(v_users, 'dname');
  var h_user_spans = getElementsByClassName(h_users_ul, 'dname');
  if(v_user_spans.length > 0){
    if (v_user_spans[0].innerText==name){
      return true;
    }
  }
  if(h_user_spans.length > 0){
    if ( h_user_spans[0].innerText==name){
      return true;
    }
  }
  return false;
}
function resizechattabs() {
tabSet.refreshState();
resizeactivegchatuserlist();
return;
try{
  var par = document.getElementById("chattabs");
  var lielements = getElementsByClassName(par, "tab");
  var li;
  var hiddenusers = getElementsByClassName(document, "hidden-more-tab-users")[0];
  var moretab = getElementsByClassName(par, "more-tab")[0];
  var key;
  hiddenusers.innerHTML = '';
  for (var i = 0; i < lielements.length ; i++) {
    li = lielements[i];
    if (li.className.indexOf('tab') == -1) continue;
    li.className = li.className.replace("hidden-tab", "");

    if (li.className == 'more-tab') {
      continue;
    }
    if (li.offsetTop > 0) {
      if (li.className.indexOf('active') > -1) { //check its active tab or not
        var prevli = lielements[i - 1];
        par.insertBefore(li, prevli); //if active tab, insert to previous position
        prevli.className = prevli.className + ' ' + 'hidden-tab';
        key = prevli.id.replace("tab_", "");
        addusertohiddentabs(key, getElementsByClassName(prevli, "user-name")[0].innerHTML, isnewmsgexists(prevli));
        continue;
      }
      li.className = li.className + ' ' + 'hidden-tab';
      key = li.id.replace("tab_", "");
      addusertohiddentabs(key, getElementsByClassName(li, "user-name")[0].innerHTML, isnewmsgexists(li));
    }
  }
  togglemoretab();
  //if (hiddenusers.getElementsByTagName("li").length == 0) {
   // moretab.style.display = 'none';
  //} else {
//    moretab.style.display = 'block';
  //}
  resizeactivegchatuserlist();
  }catch(err){
  }
}
function togglemoretab() {
  var par = document.getElementById("chattabs");
  var moretab = getElementsByClassName(par, "more-tab")[0];
  var hiddenusers = getElementsByClassName(document, "hidden-more-tab-users")[0];
  if (hiddenusers.getElementsByTagName("li").length == 0) {
    moretab.style.display = 'none';
  } else {
    moretab.style.display = 'block';
  }
  togglehiddenmoretabsalert();
}
function addusertohiddentabs(key, name, newmessage) {
  var hiddenusers = getElementsByClassName(document, "hidden-more-tab-users")[0];
  var liuser = document.createElement("li");
  liuser.id = 'htab_' + key;
  liuser.setAttribute("onclick", "javascript:selecthiddentab(this, '" + key + "')");
  //liuser.innerHTML = '<span class="name">' + name + '</span><span class="new-message" style="display:' + (newmessage ? 'block' : 'none') +'"></span>';
  liuser.innerHTML = '<span class="name">' + name + '</span><div class="tab-badge" style="display:' + (newmessage ? 'block' : 'none') +'"><div class="tab-badge-num"></div></div>';
  hiddenusers.appendChild(liuser);  //append name to hidden user tab
}
function selecthiddentab(that, key) {
  var par = document.getElementById("chattabs");
  var scrollinner = getElementsByClassName(par, 'scroll_tab_inner')[0];
  var lielements = getElementsByClassName(par, "tab");
  var li;
  var selli = document.getElementById('tab_' + key);
  var innerwidth = scrollinner.offsetWidth;
  var matched = false;
  var prevli;
  var i;
  var scrollleft = scrollinner.scrollLeft;
  var tabwidth = 0;
  innerwidth = innerwidth + scrollleft;
  for (i = 0; i < lielements.length ; i++) {
    li = lielements[i];
    tabwidth = tabwidth + li.offsetWidth;
    if (tabwidth < scrollleft || tabwidth > innerwidth) { //check hidden tabs available or not
      matched = true;
      break;
    }
  }
  if (matched == false) return;
  prevli = getinactivetab(key);
  if (prevli) {
    swapelements(prevli, selli);
  } else {
    prevli = getinactivetab(key, true);
    swapelements(prevli, selli);
  }
  selectchattab(key);
}
function showhiddenmoretabs(isshow) {
  var hiddentabs = getElementsByClassName(document, 'hidden-more-tab')[0];
  if(!hiddentabs) return;
  if (isshow) {
    hiddentabs.style.display = 'block';
  } else {
    hiddentabs.style.display = 'none';
  }
}
function togglehiddenmoretabs() {
  var hiddentabs = getElementsByClassName(document, 'hidden-more-tab')[0];
  if(!hiddentabs) return;
  if (hiddentabs.style.display == 'none') {
    hiddentabs.style.display = 'block';
  } else {
    hiddentabs.style.display = 'none';
  }
}
function activetab(key) {
  var tab = document.getElementById('tab_' + key);
  if (tab.className.indexOf('hidden-tab') > -1) {
    var htab = document.getElementById('htab_' + key);
    selecthiddentab(htab, key);
  }else{
    selectchattab(key);
  }
}
function showmoretabs(isshow) {
  var hiddentabs = getElementsByClassName(document, 'hidden-more-tab')[0];
  if(!hiddentabs) return;
  if (isshow) {
    hiddentabs.style.display = 'block';
  } else {
    hiddentabs.style.display = 'none';
  }
}
function clearbody(key) {
  var ele = document.getElementById('overlay_' + key);
  ele.innerHTML = '';
  ele = document.getElementById('dateheader'); //remove header
  if (ele) ele.remove();
  ele = document.getElementById('cb_' + key);
  if(ele){
    setoverflowchatpanel(ele);
  }
}

function galleryclearbody(key) {
  var ele = document.getElementById('gallery_' + key);
  ele.innerHTML = '';
  ele = document.getElementById('dateheader'); //remove header
  if (ele) ele.remove();
  ele = document.getElementById('cb_' + key);
  if(ele){
    setoverflowchatpanel(ele);
  }
}
function getscrolltop(id){
  var ele = document.getElementById(id);
  if(ele){
    return ele.scrollTop;
  }
}
function setscrolltop(id, top){
  var ele = document.getElementById(id);
  if(ele){
    ele.scrollTop = top;
    setoverflowchatpanel(ele);
  }
}
function smoothscrolltoelement(id, key) {
  var ele = document.getElementById(id);
  ele.scrollIntoView({ behavior: "smooth", block: "end"});
  ele = document.getElementById('cb_' + key);
  if(ele){
    setoverflowchatpanel(ele);
  }
}
function scrolltobottombody(id) {
  var ele = document.getElementById(id);
  if(ele){
    ele.scrollTop = ele.scrollHeight - ele.clientHeight;
    setTimeout(function () {
      ele.scrollTop = ele.scrollHeight - ele.clientHeight;
      window.external.SetScrollPosition(id.replace('cb_',''));
    }, 1000); //for animation chat

    setoverflowchatpanel(ele);
  }
}
function galleryscrolltoelement(id,key) {
 var ele = document.getElementById('gallery_' + key);
  ele.scrollIntoView({ behavior: "smooth", block: "end"});
  ele = document.getElementById('cb_' + key);
  if(ele){
    setoverflowchatpanel(ele);
  }
  }
function galleryscrolltobottombody(id) {
  var ele = document.getElementById(id);
  if(ele){
    ele.scrollTop = ele.scrollHeight - ele.clientHeight;
    setTimeout(function () {
      ele.scrollTop = ele.scrollHeight - ele.clientHeight;
      window.external.SetScrollPosition(id.replace('cb_',''));
    }, 1000); //for animation chat

    setoverflowchatpanel(ele);
  }
}

function scrolltotop(id) {
  var ele = document.getElementById(id);
  if(ele){
    ele.scrollTop = 0;
    setoverflowchatpanel(ele);
  }
}
function galleryscrolltotop(id) {
  var ele = document.getElementById(id);
  if(ele){
    userScroll=false;
      setTimeout(function () {
          ele.scrollTop = 0;
      }, 1000);
    //setoverflowchatpanel(ele);
  }
}

function setoverflowchatpanel(ele) {
  if (!ele) return;
  if (ele.scrollHeight > ele.clientHeight) {
    if (ele.style.overflowY.toLowerCase() != 'scroll') {
      ele.style.overflowY = 'scroll';
    }
  } else {
    if (ele.style.overflowY.toLowerCase() != 'auto') {
      ele.style.overflowY = 'auto';
    }
  }
}
function adjustpanelbodyheight(key) {
  var pane = document.getElementById('chat_' + key);
  var chatbody = document.getElementById('cb_' + key);
  if (!pane || !chatbody) return;
  var height = pane.clientHeight;
  for (var child = pane.firstChild; child; child = child.nextSibling) {
    if (child.nodeType == 1 && child != chatbody) height -= child.offsetHeight;
  }
  chatbody.style.height = Math.max(height, 0) + 'px';
  setoverflowchatpanel(chatbody);
}
function changephoto(key, path) {
  var tab = document.getElementById('tab_' + key);
  if(!tab){
    tab = document.getElementById('chat_' + key); //popup view
  }
  if (tab) {
    var img = getElementsByClassName(tab, 'my-user-photo')[0];
    if(!img){
      img = getElementsByClassName(tab, 'tab-hash')[0];
    }
    if (img) {
      img.src = path;
    }
  }
}
function showack(key, val) {
  var par = document.getElementById('chat_' + key);
  var ack = getElementsByClassName(par, 'chat-ack')[0];
  if(!ack) return;
  if (val == 1) {
    ack.style.display = 'block';
  } else {
    ack.style.display = 'none';
  }
}
function showadduser(key, val) {
  var par = document.getElementById('cti_' + key);
  var adduser = getElementsByClassName(par, 'chat-add-user')[0];
  if(!adduser) return;
  if (val == 1) {
    adduser.style.display = 'block';
  } else {
    adduser.style.display = 'none';
  }
}
function resizegchatuserlist(key) {
  var cpanel= document.getElementById('chat_' + key);
  if (!cpanel) return;
  var morespan;
  var h_users = document.getElementById('gc_h_' + key);
  if(!h_users) return;
  var taskstatus = document.getElementById('gc_st_' + key);
  var par = h_users.parentNode;
  var assignee = getElementsByClassName(par, 'task-assignee')[0];
  var awidth = 0;
  if (assignee) {
    awidth = assignee.offsetWidth;
  }
  if (taskstatus) {
    awidth += taskstatus.offsetWidth;
  }
  h_users.style.width = (par.offsetWidth - awidth - 100) + 'px';

  var h_users_ul = getElementsByClassName(h_users, 'user-list')[0];
  var spans = getElementsByClassName(h_users_ul, "dname");
  morespan = getElementsByClassName(cpanel, "h-more-user-count")[0];
        
  var span, totw = 0, parw = 0;
  var hideusercount = 0;
  var totusers = spans.length;
  parw = h_users.clientWidth;
  for (var j = 0; j < spans.length; j++) {
    spans[j].parentNode.className = '';
  }
  for (var j = 0; j < totusers; j++) {
    span = spans[j];
    totw += span.parentNode.clientWidth;
    if (totw > parw) {
      morespan.innerHTML = ' and ' + (totusers - j) + ' more';
      var k, temptotw = totw;

      for (k = j-1; k > 0;k--){ //find out which one suitable with more span
        temptotw = temptotw - spans[k].parentNode.clientWidth;
        if (temptotw + morespan.clientWidth > parw) {
          continue;
        } else {
          break;
        }
      }
      for (var m = k; m < totusers; m++) { //hide other users
        hideusercount += 1;
        spans[m].parentNode.className = 'hide';
      }
      //if(hideusercount == totusers){
        //h_users.style.display='none';
      //}else{
      //  h_users.style.display='';
      //}
      break;
      //hideusercount += 1;
      //spans[j - 1].parentNode.className = 'hide';
      //span.parentNode.className = 'hide';
    } else {
      span.parentNode.className = '';
    }
  }

  if(morespan){
     if(hideusercount > 0 && totusers !=hideusercount){
       //hideusercount += 1;
      morespan.style.display = 'block';
      morespan.innerHTML = ' and ' + hideusercount + ' more';
    } else {
      morespan.innerHTML = '';
      morespan.style.display = 'none';
    }
  }
}
function resizeactivegchatuserlist() {
  var chatpanels = getElementsByClassName(document, "chat-pane");
  if(!chatpanels) return;
  var cpanel;
  var key;
  var morespan;
  for (var i = 0; i < chatpanels.length ; i++) {
    cpanel = chatpanels[i];
    if (cpanel.className.indexOf('active') == -1) continue;
    key = cpanel.id.replace("chat_", "");
    resizegchatuserlist(key);
    /*var h_users = document.getElementById('gc_h_' + key);
    if(!h_users) return;
    var h_users_ul = getElementsByClassName(h_users, 'user-list')[0];
    var spans = getElementsByClassName(h_users_ul, "dname");
    morespan = getElementsByClassName(cpanel, "h-more-user-count")[0];
        
    var span, totw = 0, parw = 0;
    var hideusercount = 0;
    var totusers = spans.length;
    parw = h_users.clientWidth;
    for (var j = 0; j < spans.length; j++) {
      spans[j].parentNode.className = '';
    }
    for (var j = 0; j < totusers; j++) {
      span = spans[j];
      totw += span.parentNode.clientWidth;
      if (totw > parw) {
        morespan.innerHTML = ' and ' + (totusers - j) + ' more';
        var k, temptotw = totw;

        for (k = j-1; k > 0;k--){ //find out which one suitable with more span
          temptotw = temptotw - spans[k].parentNode.clientWidth;
          if (temptotw + morespan.clientWidth > parw) {
            continue;
          } else {
            break;
          }
        }
        for (var m = k; m < totusers; m++) { //hide other users
          hideusercount += 1;
          spans[m].parentNode.className = 'hide';
        }
        break;
        //hideusercount += 1;
        //spans[j - 1].parentNode.className = 'hide';
        //span.parentNode.className = 'hide';
      } else {
        span.parentNode.className = '';
      }
    }
    if(hideusercount > 0){
      //hideusercount += 1;
      morespan.style.display = 'block';
      morespan.innerHTML = ' and ' + hideusercount + ' more';
    } else {
      morespan.innerHTML = '';
      morespan.style.display = 'none';
    }*/
    return;
  }
}
function dragenterchattab(key,e) {

    var tab = document.getElementById('tab_' + key);
       if (tab.className.indexOf('active') > -1 && tab.hasAttribute("re")===false) { //check its active tab or not
       tab.setAttribute("re", "1");
         window.external.MouseLeaveChatTab(key);
       }
        
   }
   function dragenternavtab(e) {

      var x = e.clientX;     // Get the horizontal coordinate
      var y = e.clientY;
      var el= document.elementFromPoint(x, 10);
      var ff= el.classList;
      if (ff=="scroll_tab_inner") {
    window.external.DragEnterNavTab();
    }else{
    window.external.DragEnterNavChatTab();
      }
   }
      function dragleavenavtab(e) {
         var x = e.clientX;     // Get the horizontal coordinate
      var y = e.clientY;
      var el= document.elementFromPoint(x, 10);
      var ff= el.classList;
      if (ff=="scroll_tab_inner") {
    window.external.DragLeaveNavTab();
    }else{
    window.external.DragLeaveNavChatTab();
      }
   }
function dragchattab(key,e) {

  //  e.stopPropagation();
    e.preventDefault();
   //window.external.MouseLeaveChatTab(key);
     //  var tab = document.getElementById('tab_' + key);
 //    if (tab.className.indexOf('active') == -1) { //check its active tab or not
     // selectchattab(key);
   //  window.external.MouseLeaveChatTab(key);
  //   }
 }
 function dropchattab(key,e) {
    //e.stopPropagation();
    e.preventDefault();
       var tab = document.getElementById('tab_' + key);
      if (tab.hasAttribute("re")) {
     tab.removeAttribute("re");
     }
     window.external.DropChatTab(key);
 }
 function dragleavechattab(key,e) {
     e.preventDefault();
    var tab = document.getElementById('tab_' + key);
      if (tab.hasAttribute("re")) {
     tab.removeAttribute("re");
    
     }
    window.external.DragLeaveChatTab(key);
 }
function draggcuser(key,e) {
    //e.stopPropagation();
    e.preventDefault();
 
 }
 function dropgcuser(key,e) {

    //e.stopPropagation();
    e.preventDefault();
    var data = event.dataTransfer.getData("Text");
    var res = data.split(">D>");
   window.external.DropGroupChatUser(key,res[0]);
 }

function showcloseicon(key, val) {

  var tab = document.getElementById('tab_' + key);
  var close = getElementsByClassName(tab, 'close')[0];
  if (val == 1) {
    close.style.display = 'block';
  } else {
    close.style.display = 'none';
  }
  
}
function isvisiblearea(key) {
  var par = document.getElementById("chattabs");
  var lielements = getElementsByClassName(par, "tab");
  var scrollinner = getElementsByClassName(par, 'scroll_tab_inner')[0];
  var innerwidth = scrollinner.offsetWidth;
  var li;
  var tabwidth = 0;
  var scrollleft = scrollinner.scrollLeft;
  var isvisible = false;
  var tabcalcwidth = 0;
      
  key = 'tab_' + key;
  innerwidth = innerwidth  + scrollleft;
  for (var i = 0; i < lielements.length ; i++) {
    li = lielements[i];
    tabwidth = tabwidth + li.offsetWidth;
    if (li.id == key) {
      if (isnewmsgexists(li)) {
        tabcalcwidth = tabwidth - li.offsetWidth;
      } else {
        tabcalcwidth = tabwidth;
      }
      if (tabcalcwidth >= scrollleft && tabwidth <= innerwidth) {
        isvisible = true;
      }else{
        var diff = tabwidth - innerwidth;
        if (diff > 0 && diff  < li.offsetWidth) {
          isvisible = true;
        }
      }
      break;
    }
  }
  return isvisible;
}
function getinactivetab(curkey, noneedchknewmsgexists) {
  if (noneedchknewmsgexists == undefined) {
    noneedchknewmsgexists = false;
  }
  var par = document.getElementById("chattabs");
  var lielements = getElementsByClassName(par, "tab");
  var scrollinner = getElementsByClassName(par, 'scroll_tab_inner')[0];
  var innerwidth = scrollinner.offsetWidth;
  var li;
  var tabwidth = 0;
  var scrollleft = scrollinner.scrollLeft;
  var curid = 'tab_' + curkey;

  innerwidth += scrollleft;
  for (var i = 0; i < lielements.length ; i++) {
    li = lielements[i];
    tabwidth  = tabwidth + li.offsetWidth;
    if (li.id == curid) continue;
    if ((tabwidth-li.offsetWidth) >= scrollleft && tabwidth <= innerwidth) {
      if (li.className.indexOf('active') == -1) { //check its active tab or not
        if (isnewmsgexists(li) == false || noneedchknewmsgexists) {
          return li;
        }
      }
    }
  }
  return null;
}
function getinactivetabfromhiddenarea(curkey, noneedchknewmsgexists) {
  if (noneedchknewmsgexists == undefined) {
    noneedchknewmsgexists = false;
  }
  var par = document.getElementById("chattabs");
  var lielements = getElementsByClassName(par, "tab");
  var scrollinner = getElementsByClassName(par, 'scroll_tab_inner')[0];
  var innerwidth = scrollinner.offsetWidth;
  var li;
  var tabwidth = 0;
  var scrollleft = scrollinner.scrollLeft;
  var curid = 'tab_' + curkey;

  innerwidth += scrollleft;
  for (var i = 0; i < lielements.length ; i++) {
    li = lielements[i];
    tabwidth = tabwidth + li.offsetWidth;
    if (li.id == curid) continue;
    if (!((tabwidth - li.offsetWidth) >= scrollleft && tabwidth <= innerwidth)) {
      if (li.className.indexOf('active') == -1) { //check its active tab or not
        if (isnewmsgexists(li) == false || noneedchknewmsgexists) {
          return li;
        }
      }
    }
  }
  return null;
}
function changeuserkey(oldkey, newkey, html, topiconshtml) {
  var tab = document.getElementById("tab_" + oldkey);
  if (tab) {
    tab.id = 'tab_' + newkey;
    tab.innerHTML = html;
    tab.setAttribute("onmouseover", "javascript:showcloseicon('" + newkey + "', 1)");
    tab.setAttribute("onmouseout", "javascript:showcloseicon('" + newkey + "', 0)");
  }
  var chattab = document.getElementById("chat_" + oldkey);
  if (chattab) {
    chattab.id = 'chat_' + newkey;
    chattab.setAttribute("ondragenter", "javascript:dragenterchattab('" + newkey + "', event)");
    chattab.setAttribute("ondragover", "javascript:dragchattab('" + newkey + "', event)");
    chattab.setAttribute("ondragleave", "javascript:dragleavechattab('" + newkey + "', event)");
    chattab.setAttribute("ondrop", "javascript:dropchattab('" + newkey + "', event)");
  }
  var chatbody = document.getElementById("cb_" + oldkey);
  if (chatbody) {
    chatbody.id = 'cb_' + newkey;
  }
  var overlay = document.getElementById("overlay_" + oldkey);
  if (overlay) {
    overlay.id = 'overlay_' + newkey;
  }
  var topicons = document.getElementById("cti_" + oldkey);
  if (topicons) {
    topicons.id = 'cti_' + newkey;
    topicons.innerHTML = topiconshtml;
  }
}
function swapelements(a, b) {
  var a_id = a.id;
  var b_id = b.id;
  var a_html = a.innerHTML;
  var b_html = b.innerHTML;
  var a_class = a.className;
  var b_class = b.className;
  var a_mouseover = a.getAttribute("onmouseover");
  var b_mouseover = b.getAttribute("onmouseover");
  var a_mouseout = a.getAttribute("onmouseout");
  var b_mouseout = b.getAttribute("onmouseout");

  a.innerHTML = b_html;
  b.innerHTML = a_html;
  a.id = b_id;
  b.id = a_id;
  a.className = b_class;
  b.className = a_class;
  if (b_mouseover) {
    a.setAttribute("onmouseover", b_mouseover);
    b.setAttribute("onmouseover", a_mouseover);
  }
  if (b_mouseout) {
    a.setAttribute("onmouseout", b_mouseout);
    b.setAttribute("onmouseout", a_mouseout);
  }
}
function isnewmsgexists(li) {
  var isexists = false;
  var newmsg = getElementsByClassName(li, "tab-badge")[0];
  if (newmsg) {
    if (newmsg.style.display == 'block') {
      isexists = true;
    }
  }
  return isexists;
}
function togglescrolltabsalert() {
  var par = document.getElementById("chattabs");
  var lielements = getElementsByClassName(par, "tab");
  var scrollleft = getElementsByClassName(par, "scroll_tab_left_button")[0];
  var scrollright = getElementsByClassName(par, "scroll_tab_right_button")[0];
  var scrollinner = getElementsByClassName(par, 'scroll_tab_inner')[0];
  var innerwidth = scrollinner.offsetWidth;
  var li;
  var tabwidth = 0;
  var scrollinnerleft = scrollinner.scrollLeft;

  innerwidth = innerwidth + scrollinnerleft;
  if (scrollleft) {
    scrollleft.className = scrollleft.className.replace('alert', '');
    for (var i = 0; i < lielements.length ; i++) {
      li = lielements[i];
      tabwidth = tabwidth + li.offsetWidth;
      if (tabwidth < scrollinnerleft) {
        if (isnewmsgexists(li)) {
          scrollleft.className = scrollleft.className + ' alert';
          break;
        }
      }
    }
  }
  if (scrollright) {
    tabwidth = 0;
    scrollright.className = scrollright.className.replace('alert', '');
    for (var i = 0; i < lielements.length ; i++) {
      li = lielements[i];
      tabwidth = tabwidth + li.offsetWidth;
      if (tabwidth > innerwidth) {
        if (isnewmsgexists(li)) {
          scrollright.className = scrollright.className + ' alert'
          break;
        }
      }
    }
  }
}
function togglehiddenmoretabsalert() {
  var hiddenusers = getElementsByClassName(document, "hidden-more-tab-users")[0];
  var newmsgs = getElementsByClassName(hiddenusers, "tab-badge");
  var isnewmsgexists = false;
  var span;
  for (var i = 0; i < newmsgs.length ; i++) {
    span = newmsgs[i];
    if (span.style.display == 'block') {
      isnewmsgexists = true;
      break;
    }
  }
  var par = document.getElementById("chattabs");
  var moretablink = getElementsByClassName(par, "more-tab-link")[0];
  if(!moretablink) return;
  var moreimg = moretablink.getElementsByTagName("img")[0];
  if (isnewmsgexists) {
    //moretablink.className = 'more-tab-link alert';
    moreimg.src = moreimg.src.replace('align_justify_36.png', 'align_justify_notify_36.png');
  } else {
    //moretablink.className = 'more-tab-link';
    moreimg.src = moreimg.src.replace('align_justify_notify_36.png', 'align_justify_36.png');
  }
}
function checkhiddentabexists() {
  var par = document.getElementById("chattabs");
  var lielements = getElementsByClassName(par, "tab");
  var li;
  var matched = false;
  var i;
  for (i = 0; i < lielements.length ; i++) {
    li = lielements[i];
    if (li.className.indexOf('hidden-tab') > -1) {
      matched = true;
      break;
    }
  }
  return matched;
}
function getelementbyquery(key, id) {
  var elms = document.querySelectorAll("[id='" + id + "']");
   var ele;
  for (var i = 0; i < elms.length; i++) {
    if (elms[i].parentNode.id == 'overlay_' + key) {
      ele = elms[i];
      break;
    }
  }
    return ele;
}   
function getgalleryelementbyquery(key, id) {
  var elms = document.querySelectorAll("[id='" + id + "']");
    var ele;
  for (var i = 0; i < elms.length; i++) {
    if (elms[i].parentNode.id == 'gallery_' + key) {
      ele = elms[i];
      break;
    }
  }
     return ele;
}                                                                                                                                                                                                         
function haselementbyquery(key, id) {
  var elms = document.querySelectorAll("[id='" + id + "']");
  var isexists = 0;
  for (var i = 0; i < elms.length; i++) {
    if (elms[i].parentNode.id == 'overlay_' + key) {
      isexists = 1;
      break;
    }
  }
  return isexists;
}
function hasgalleryelementbyquery(key, id) {
   var elms = document.querySelectorAll("[id='" + id + "']");
  var isexists = 0;
  for (var i = 0; i < elms.length; i++) {
    if (elms[i].parentNode.id == 'gallery_' + key) {
        isexists = 1;
      break;
    }
  }
  return isexists;
}
var INTERVAL_BLINKCHAT = 0;
function startbadge() {
  stopbadge();
  INTERVAL_BLINKCHAT = setInterval(updatebadge, 2000);
}
function stopbadge() {
  clearInterval(INTERVAL_BLINKCHAT);
}
function updatebadge() {
  var badges = getElementsByClassName(document, 'tab-badge-new');
  if (badges.length == 0) {
    stopbadge();
    return;
  }
  var badge;
  for (var i = 0; i < badges.length; i++) {
    badge = badges[i];
    var badgeChild = badge.children[0];
    if (badgeChild.className == 'tab-badge-num')
      badge.removeChild(badge.children[0]);

    badgeNum = document.createElement('div');
    badgeNum.setAttribute('class', 'tab-badge-num');
    //badgeNum.innerText = alertNum;
    var insertedElement = badge.insertBefore(badgeNum, badge.firstChild);
  }
  //var arrowleft = getElementsByClassName(document, 'scroll_tab_left_button')[0];
  //badgetabarrow(arrowleft);
  //var arrowright = getElementsByClassName(document, 'scroll_tab_right_button')[0];
  //badgetabarrow(arrowright);

}
function badgetabarrow(ele){
  if(ele){
    if(ele.className.indexOf('alert') > -1){
      if(ele.className.indexOf('arrow-badge2') > -1){
        ele.className = ele.className.replace(' arrow-badge2', '');
        ele.className = ele.className + ' arrow-badge';
      }else{
        ele.className = ele.className.replace(' arrow-badge', '');
        ele.className = ele.className + ' arrow-badge2';
      }
    }
  }
}
function changetitle(key, title) {
  var tab = document.getElementById('tab_' + key);
  var uname;
  if (tab) {
    uname = getElementsByClassName(tab, 'user-name')[0];
    if (uname) uname.innerHTML = title;
  } else {
    tab = document.getElementById('chat_' + key);
    if (tab) {
      uname = getElementsByClassName(tab, 'name')[0];
      if (uname) uname.innerHTML = title;
    }
  }
}
function changetaskassignee(key, html) {
  var assignee = getElementsByClassName(document.getElementById('chat_' + key), 'task-assignee')[0];
  if (assignee) assignee.innerHTML = html;
}
function changetaskstatus(key, status, color) {
  var ele = document.getElementById('gc_st_' + key);
  if (!ele) {
    var assignee = getElementsByClassName(document.getElementById('chat_' + key), 'task-assignee')[0];
    if (!assignee) return;
    assignee.insertAdjacentHTML('afterend', "<div id='gc_st_" + key + "' class='pull-right taskstatus-assignee show'></div>");
    ele = document.getElementById('gc_st_' + key);
  }
  ele.innerText = status;
  if (color) ele.style.color = color;
}
function updateplugintab(oldkey, newkey, title, html) {
  var tab = document.getElementById('tab_' + oldkey);
  if (!tab) return;
  tab.id = 'tab_' + newkey;
  tab.innerHTML = html;
  tab.setAttribute("onmouseover", "javascript:showcloseicon('" + newkey + "', 1)");
  tab.setAttribute("onmouseout", "javascript:showcloseicon('" + newkey + "', 0)");

  var chat = document.getElementById('chat_' + oldkey);
  chat.id = 'chat_' + newkey;
  changetitle(newkey, title);
}
function getfiledescription(key) {
  var par = document.getElementById('c_' + key);
  var html = '';
  if (par) {
    var desc = getElementsByClassName(par, 'file-description')[0];
    if (desc) {
      html =desc.innerHTML;
    }
  }
  return html;
}
function changeloadicon(classname, newpath){
  var imgs = getElementsByClassName(document, classname);
  for (var i=0 ; i<imgs.length; i++){
    imgs[i].src = newpath;
  }
}
var USERNOTIFYTIMER;
function showusernotification(text) {
	var notifylabel = document.getElementById("user-notify");
	notifylabel.innerHTML = text;
	notifylabel.style.display = 'block';
	clearTimeout(USERNOTIFYTIMER);
	USERNOTIFYTIMER = setTimeout(function () {
		notifylabel.style.display = 'none';
	}, 3000);
}
function hideusernotification() {
	var notifylabel = document.getElementById("user-notify");
	if(notifylabel){
		notifylabel.style.display = 'none';
	}
}

window.onclick = function(e){
  e = window.event || e;
  var target = e.target || e.srcElement;
	if(target){
    var par = target.parentNode;
    var parentclass;
    var myclassname=target.className;
	  if(par){
	    parentclass=target.parentNode.className;
	  }
       if(myclassname.indexOf('dname') > -1 || parentclass == 'more-tab-link' || myclassname.indexOf('topicons') > -1 || myclassname.indexOf('header-name') > -1 || myclassname.indexOf('checkgallery') > -1 || myclassname.indexOf('arrowgallery') > -1) {
      return;
    }
	}
 hidegallerymenu();
  hideremoveusermenu();
  showhiddenmoretabs(false);
};
//window.onresize = resizechattabs;
               ]]></string>.Value
    ' Puts the horizontal scroll-tab script from IBROWSER_WINDOW_VIEW first, followed by a CRLF
    ' and then the chat script, so in the returned text that code comes before the chat functions.
    Return IBROWSER_WINDOW_VIEW.GetHorizontalScrollTabsJS() & vbCrLf & chattabsjs
  End Function
End Class
