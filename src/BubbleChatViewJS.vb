''' <summary>
''' Supplies one JavaScript source string, built from an XML literal, that a chat view's page uses
''' to jump to and highlight messages and to place the acknowledgement popover. When a message
''' element is found, it is tinted and page scrolling is suspended. After two seconds the tint steps
''' through a fading colour sequence, and then scrolling is restored. When the element is not found,
''' the request goes back to the host through window.external with an incremented attempt count.
''' Popover placement reads the current scroll offsets, using a chat panel's own values when that
''' panel exists.
''' </summary>
Public Class BubbleChatViewJS

    ''' <summary>
    ''' Builds the script text again on each call. The returned string holds the
    ''' DEFAULT_SCROLL_TOP_SIZE assignment, then scrolltoelement and scrolltoreplyprivateelement,
    ''' then the two functions from the CDATA section, in that order.
    ''' </summary>
    Public Shared Function GetMainJS() As String
        ' In scrolltoelement, the 'message-selector' class added to the element is later stripped
        ' by accordionbgcolor along with its numbered variants, so the highlight leaves no
        ' selector class behind. The fade starts 2000 ms after the jump, and the reply-arrow check
        ' runs 1000 ms after it. A missing element is not treated as an error: the id, key and
        ' times+1 go to the host's FocusToMessage, so a times of '2' is passed on as 3.
        ' ShowReplyArrow is called whenever rid is given, whether or not the element was found.
        Dim xelm = <string>
                  DEFAULT_SCROLL_TOP_SIZE = 9;
                  function scrolltoelement(id, key, times,rid){
                        var ele =document.getElementById(id);
                     if(ele){
                        var elementRect = ele.getBoundingClientRect();
                        var absoluteElementTop = elementRect.top + window.pageYOffset;
                        ele.style.backgroundColor='#ffffab';
                        ele.className = ele.className + ' message-selector';
                        if (disable_scroll){
                          disable_scroll();
                        };
                        setTimeout(function(){ 
                          //ele.style.backgroundColor='';
                          var acolor = ['#ffffab', '#ffffcf', '#ffffde', '#fffff1', ''];
                          accordionbgcolor(ele.id, acolor, 0);
                        }, 2000);
                        setTimeout(function(){
																					checkreplyarrowimg();
                        }, 1000);
                        //if (window.pageXOffset !== undefined){  //comment for web tab chat
                        //  window.scrollTo(0, absoluteElementTop - 30);
                        //}else{
                          ele.scrollIntoView();
                        //}
                     }else{
                          window.external.FocusToMessage(id, key, parseInt(times)+1);
                    }
                    if (rid !==undefined){
                      window.external.ShowReplyArrow(rid,key);
                      }
                  }
								
     function scrolltoreplyprivateelement(id, key, times,chatkey){
       window.external.OpenReplyPrivateChatWindow(id, key, parseInt(times)+1,chatkey);
                  }
    </string>
        ' This part is wrapped in CDATA because it contains '<' and '&&', which XML literal text
        ' would reject. accordionbgcolor applies one colour per 50 ms tick and recurses until the
        ' list is used up; with five colours, the final empty colour lands about 250 ms in,
        ' selector classes are removed and scrolling returns. A white background ends it early.
        ' showackusers shows the popover briefly to measure it, then centres it on adjusttop
        ' (height 120, adjusttop 10 gives top -50). It pulls the popover down to the visible top
        ' or up from the scroll height, and flips sides when message width plus popover width plus
        ' 20 exceeds the available width.
        xelm.Add(<![CDATA[
                  function accordionbgcolor(id, acolor, indx){
                    setTimeout(function(){ 
                      var ele = document.getElementById(id);                      
                      if (ele.style.backgroundColor == "white") {
                          instantenablescroll();
                          return;
                      }
                      ele.style.backgroundColor=acolor[indx];
                      ele.className = ele.className + ' message-selector' + indx;
                      indx+=1;
                      if (indx <acolor.length){
                        accordionbgcolor(id, acolor, indx);
                      }else{
                        var cnames = ele.className.split(" ");
                        var newcname = '';
                        for (i = 0; i < cnames.length; i++) {
                          if (cnames[i].indexOf("message-selector") == -1) {
                            newcname +=  ' ' + cnames[i];
                          }
                        }
                        ele.className = newcname;
                        instantenablescroll(); 
                      }
                    }, 50);
                  }
     function showackusers(chatkey, mid, adjusttop) {
      var pop = document.getElementById('au_' + mid);
      if (!pop) return;
      var acklist = getElementsByClassName(pop, 'ack-list')[0];
      if (!acklist) return;
      var lielements = acklist.getElementsByTagName("li");
      if (lielements.length == 0) return;
      var popover = getElementsByClassName(pop, 'popover-content')[0];
      if (pop.offsetHeight > 200) {
        if (popover) {
          popover.style.height = '200px';
          if (popover.scrollHeight > popover.clientHeight) {
            popover.style.paddingRight = '20px';
          }
        }
      }
      var top;
      var scrollTop = (document.documentElement && document.documentElement.scrollTop) || document.body.scrollTop;
      var scrollHeight = (document.documentElement && document.documentElement.scrollHeight) || document.body.scrollHeight;
      var offsetWidth = (document.documentElement && document.documentElement.offsetWidth) || document.body.offsetWidth;
      var chatpanel = document.getElementById("cb_"+ chatkey); //web tab
      if (chatpanel) {
        scrollTop = chatpanel.scrollTop;
        scrollHeight = chatpanel.scrollHeight;
        offsetWidth = chatpanel.offsetWidth;
      }

      pop.style.display = 'block';
      var popwidth = pop.offsetWidth;
      var popheight = pop.offsetHeight;
      top = -1 * (popheight / 2 - adjusttop); //old code end here
      pop.style.display = 'none';
      var arrowtop = "50%";
      var poparrow = getElementsByClassName(pop, 'arrow')[0];
      if (top < scrollTop - pop.parentElement.offsetTop) {
        top = scrollTop - pop.parentElement.offsetTop;
        arrowtop = -1 * (scrollTop - pop.parentElement.offsetTop - pop.parentElement.offsetHeight + 6);
        if(poparrow) poparrow.style.top = arrowtop;
      } else {
        if ((pop.parentElement.offsetTop + popheight) > scrollHeight) {
          if (scrollHeight > pop.parentElement.offsetTop) {
            top = (scrollHeight - pop.parentElement.offsetTop - popheight);
            if (msieversion() == 7) {
              top = top - 10;
            }
          } else {
            top = -1 * (popheight - 25);
          }
          arrowtop = scrollHeight - pop.parentElement.offsetTop - pop.parentElement.offsetHeight - 5;
          if(poparrow){
            poparrow.style.top = 'auto';
            poparrow.style.bottom = arrowtop - DEFAULT_ACK_USER_TOP;
          }
        } else {
          if(poparrow) poparrow.style.top = arrowtop;
        }
      }
      if (window.getComputedStyle) {
        var msgdv = document.getElementById('c_' + mid);
        if(msgdv){
          var totwidth = msgdv.offsetWidth + popwidth + 20;
          //var ackdv = document.getElementById('a_' + mid);
          //var totwidth = ackdv.offsetWidth + ackdv.offsetLeft + popwidth + 23;
          var popparentfloat = window.getComputedStyle(pop.parentNode).cssFloat;
          if (totwidth > offsetWidth) {
            if (pop.parentNode.className.indexOf('right') > -1) { //sender message
              if (popparentfloat == 'right') { // width < 1000
                pop.className = "popover right";
                pop.style.left = 'auto';
                pop.style.right = (-1 * (popwidth + 30)) + 'px';
              } else {
                pop.className = "popover left";
                pop.style.right = 'auto';
                pop.style.left = (-1 * (popwidth + 20)) + 'px';
              }
            } else {    //receiver message
              pop.className = "popover left";
              pop.style.left = (-1 * (popwidth + 20)) + 'px';
            }
          } else {
            if (pop.parentNode.className.indexOf('right') > -1) {
              if (popparentfloat == 'right') { // width < 1000
                pop.className = "popover left";
                pop.style.left = 'auto';
                pop.style.right = '7px';
              } else {
                pop.className = "popover right";
                pop.style.left = '0px';
                pop.style.right = 'auto';
              }
            } else {
              pop.className = "popover right";
              pop.style.left = '0px';
            }
          }
        }else{
          top=adjusttop;
        }
      }
      pop.style.top = top;
      pop.style.display = 'block';
    }
    ]]>)
        ' Value joins the text of the element and the appended CDATA node, so the script comes out
        ' as plain text with no XML tags or CDATA markers.
        Return xelm.Value
    End Function
End Class
