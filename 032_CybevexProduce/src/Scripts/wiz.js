// The form page's script (loaded by Views/Wizard/QA.cshtml). The form in the page container (#wizPage) is posted
// from here and the answer is put in its place, so the scripts the actions answer run in this page; popups in
// frames call the close and reload members through parent.wiz.
var wiz = (function () {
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

    function closeModals() {
        document.querySelectorAll('dialog').forEach(function (d) { d.remove(); });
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

    return {
        formIsDirty: false,
        lastFocusedControlId: null,

        // Runs an action after the user agrees to its message.
        doAction: function (message, rootUrl, actionUrl) {
            if (window.confirm(message)) wiz.goToLink(rootUrl, actionUrl);
        },

        // Opens a link given relative to the application root.
        goToLink: function (rootUrl, actionUrl) {
            window.location = rootUrl.replace(/\/$/, '') + '/' + actionUrl.replace(/^\//, '');
        },

        closeFullscreenModal: closeModals,
        closeLargeDraggableModal: closeModals,
        closeLargeModal: closeModals,

        // Posts the page's answers again and shows the page as the server renders it now.
        reload: function () {
            post(page().querySelector('form'), null, page().getAttribute('data-reload'));
        }
    };
})();
