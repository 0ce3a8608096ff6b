// The form page's script (loaded by Views/Wizard/QA.cshtml). The form in the page container (#wizPage) is posted
// from here and the answer is put in its place, so the scripts the actions answer run in this page; popups in
// frames (ids fullscreenModal, largeDraggableModal, largeModal) call the close and reload members through parent.wiz.
(function (wiz) {
    if (wiz.reload) return;

    function page() {
        return document.getElementById('wizPage');
    }

    // Puts an answer in the page container and runs the scripts it holds.
    function show(html) {
        page().innerHTML = html;
        page().querySelectorAll('script').forEach(function (old) {
            var script = document.createElement('script');
            script.text = old.text;
            old.replaceWith(script);
        });
        var focused = wiz.lastFocusedControlId && document.getElementsByName(wiz.lastFocusedControlId)[0];
        if (focused) focused.focus();
    }

    function post(form, submitter, url) {
        var data = new FormData(form, submitter);
        wiz.lastFocusedControlId = null;
        fetch(url, { method: 'POST', body: new URLSearchParams(data), credentials: 'same-origin' })
            .then(function (answer) { return answer.text(); })
            .then(function (html) { wiz.formIsDirty = false; show(html); });
    }

    function hide(id) {
        var frame = document.getElementById(id);
        if (frame) frame.hidden = true;
    }

    document.addEventListener('change', function (e) {
        if (page() && page().contains(e.target)) wiz.formIsDirty = true;
    });

    document.addEventListener('submit', function (e) {
        var form = e.target;
        if (!page() || !page().contains(form)) return;
        e.preventDefault();
        var button = e.submitter;
        post(form, button, (button && button.getAttribute('formaction')) || form.getAttribute('action'));
    });

    window.addEventListener('beforeunload', function (e) {
        if (wiz.formIsDirty) {
            e.preventDefault();
            e.returnValue = '';
        }
    });

    wiz.formIsDirty = false;
    wiz.lastFocusedControlId = null;

    // Runs an action after the user agrees to its message.
    wiz.doAction = function (message, rootUrl, actionUrl) {
        if (window.confirm(message)) wiz.goToLink(rootUrl, actionUrl);
    };

    // Opens a link given relative to the application root.
    wiz.goToLink = function (rootUrl, actionUrl) {
        window.location = rootUrl.replace(/\/$/, '') + '/' + actionUrl.replace(/^\//, '');
    };

    wiz.closeFullscreenModal = function () { hide('fullscreenModal'); };
    wiz.closeLargeDraggableModal = function () { hide('largeDraggableModal'); };
    wiz.closeLargeModal = function () { hide('largeModal'); };

    // Posts the page's answers again and shows the page as the server renders it now.
    wiz.reload = function () {
        post(page().querySelector('form'), null, page().getAttribute('data-reload'));
    };
})(window.wiz = window.wiz || {});
