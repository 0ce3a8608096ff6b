// The date box's pick link (ctlDate) opens the date picker (controls/DateSelect.aspx, URL-encoded by the control) in
// a window; the picker writes the chosen date into the box named by src and closes.
function pickDate(url, id) {
    var box = document.getElementById(id);
    window.open(decodeURIComponent(url.replace(/\+/g, ' ')) + '?src=' + encodeURIComponent(id) + '&SelDate=' + encodeURIComponent(box ? box.value : ''),
        'pickDate', 'width=320,height=320');
}
