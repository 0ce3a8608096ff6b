// The members the actions' answers call. The form page (Views/Wizard/Page.cshtml) loads this script; its buttons post
// the form as a page does, except Generate, whose answer is a script: it is posted from here and its answer becomes
// the page, so the script runs where wiz is defined. Popup frames (fullscreenModal, largeDraggableModal, largeModal)
// call the close and reload members through parent.wiz.
(function (wiz) {
    function pageForm() {
        return document.querySelector('form[data-reload]');
    }

    function hide(id) {
        var frame = document.getElementById(id);
        if (frame) frame.hidden = true;
    }

    document.addEventListener('change', function (e) {
        if (pageForm() && pageForm().contains(e.target)) wiz.formIsDirty = true;
    });

    document.addEventListener('submit', function (e) {
        wiz.formIsDirty = false;
        sessionStorage.setItem('wizScrollY', window.scrollY);
        var button = e.submitter;
        if (!button || button.name !== 'generateAction') return;
        e.preventDefault();
        fetch(button.getAttribute('formaction'), { method: 'POST', body: new URLSearchParams(new FormData(e.target, button)), credentials: 'same-origin' })
            .then(function (answer) { return answer.text(); })
            .then(function (html) { document.open(); document.write(html); document.close(); });
    });

    // A page that keeps its place (data-keep-scroll) opens where the page it was posted from was scrolled to.
    document.addEventListener('DOMContentLoaded', function () {
        var focused = wiz.lastFocusedControlId && document.getElementsByName(wiz.lastFocusedControlId)[0];
        if (focused) focused.focus();
        var y = sessionStorage.getItem('wizScrollY');
        sessionStorage.removeItem('wizScrollY');
        if (y && pageForm() && pageForm().getAttribute('data-keep-scroll')) window.scrollTo(0, +y);
    });

    window.addEventListener('beforeunload', function (e) {
        if (wiz.formIsDirty) {
            e.preventDefault();
            e.returnValue = '';
        }
    });

    wiz.formIsDirty = false;
    wiz.lastFocusedControlId = null;

    // Runs an action after the user agrees to its message: posted with the page's anti-forgery token, as the
    // actions it runs (deleting and aborting) take only a post that carries it.
    wiz.doAction = function (message, rootUrl, actionUrl) {
        if (!window.confirm(message)) return;
        var post = document.createElement('form'), token = document.querySelector('input[name=__RequestVerificationToken]');
        post.method = 'post';
        post.action = rootUrl.replace(/\/$/, '') + '/' + actionUrl.replace(/^\//, '');
        if (token) post.appendChild(token.cloneNode());
        document.body.appendChild(post);
        post.submit();
    };

    // Opens a link given relative to the application root.
    wiz.goToLink = function (rootUrl, actionUrl) {
        window.location = rootUrl.replace(/\/$/, '') + '/' + actionUrl.replace(/^\//, '');
    };

    wiz.closeFullscreenModal = function () { hide('fullscreenModal'); };
    wiz.closeLargeDraggableModal = function () { hide('largeDraggableModal'); };
    wiz.closeLargeModal = function () { hide('largeModal'); };

    // Posts the page's answers to ReloadPage, which shows the page as the server renders it now.
    wiz.reload = function () {
        var form = pageForm();
        form.action = form.getAttribute('data-reload');
        wiz.formIsDirty = false;
        sessionStorage.setItem('wizScrollY', window.scrollY);
        form.submit();
    };
})(window.wiz = window.wiz || {});

// Calls of the form pages to the actions that answer data to a script, and the frames the popup actions answer in.
(function (wiz) {
    function send(method, url, data, done) {
        var body = null, headers = {};
        if (data !== undefined) {
            if (typeof data === 'string') { body = data; headers['Content-Type'] = 'application/json'; }
            else { body = new URLSearchParams(data); }
        }
        fetch(url, { method: method, body: body, headers: headers, credentials: 'same-origin', keepalive: method === 'POST' })
            .then(function (r) { return r.ok ? r.text() : Promise.reject(r.status); })
            .then(function (t) { if (done) done(t); }, function (s) { if (done) done(null, s); });
    }
    function json(t) { try { return JSON.parse(t); } catch (e) { return null; } }
    function form() { var f = document.querySelector('input[name=hidLogGuid]'); return f ? f.form : null; }

    // Popups: one frame a kind (fullscreen, largeDraggable, large), id "<kind>Modal"; the close... members hide it.
    wiz.openModal = function (kind, url) {
        var frame = document.getElementById(kind + 'Modal');
        if (!frame) { frame = document.createElement('iframe'); frame.id = kind + 'Modal'; frame.className = 'wiz-modal ' + kind; document.body.appendChild(frame); }
        frame.src = url; frame.hidden = false;
        return false;
    };
    // ImportRepeatedItems answers this: bind only the rows that were there before the import, then reload the page.
    wiz.importComplete = function (fragment, section, repeatPath, lastRow) {
        var f = form();
        if (f) f.elements.custAction.value = 'import' + fragment + section + repeatPath + '_' + lastRow;
        wiz.closeLargeModal();
        wiz.reload();
    };
    // SelectFile's form: the upload answers a bare status; then the page is shown again with the file.
    wiz.upload = function (f) {
        var error = f.querySelector('.error'), file = f.elements.dataFile.files[0];
        if (!file) return false;
        send('GET', f.action + '&fileTypes=1&dataFile=' + encodeURIComponent(file.name), undefined, function (t) {
            if (t) { error.textContent = t; return; }
            fetch(f.action, { method: 'POST', body: new FormData(f), credentials: 'same-origin' }).then(function (r) {
                if (r.status === 413) { error.textContent = f.getAttribute('data-too-large'); return; }
                parent.wiz.closeLargeModal();
                parent.wiz.reload();
            });
        });
        return false;
    };
    // Prompt fragments (save description, access code, reassign to e-mail) into a part of the page's form.
    wiz.prompt = function (url, id) {
        var box = document.getElementById(id);
        send('GET', url, undefined, function (t) { if (t !== null) { box.querySelector('.prompt').innerHTML = t; box.hidden = false; } });
        return false;
    };
    wiz.grid = function (box) {
        send('GET', box.getAttribute('data-url'), undefined, function (t) {
            var g = json(t) || {}, html = '';
            if (g.error) { box.textContent = g.error; return; }
            html += '<tr>' + (g.columns || []).map(function (c) { return '<th>' + c.displayname + '</th>'; }).join('') + '</tr>';
            (g.data || []).forEach(function (row) { html += '<tr>' + row.map(function (cell) { return '<td>' + cell + '</td>'; }).join('') + '</tr>'; });
            box.innerHTML = '<table>' + html + '</table>';
        });
    };
    wiz.autoComplete = function (input) {
        send('GET', input.getAttribute('data-url') + '&term=' + encodeURIComponent(input.value), undefined, function (t) {
            var list = document.getElementById(input.getAttribute('list'));
            list.innerHTML = '';
            (json(t) || []).forEach(function (v) { var o = document.createElement('option'); o.value = v; list.appendChild(o); });
        });
    };
    wiz.help = function (link, url, data) {
        send('POST', url, data, function (t) { var box = link.nextElementSibling; box.innerHTML = json(t) || ''; box.hidden = false; });
        return false;
    };
    wiz.formatCurrency = function (input, url, data) {
        data.value = input.value;
        send('POST', url, data, function (t) { var v = json(t); if (v !== null) input.value = v; });
    };
    wiz.getAddress = function (select, url, prefix) {
        var id = select.options[select.selectedIndex].getAttribute('data-id');
        if (!id) return;
        send('POST', url, { addressId: id }, function (t) {
            var a = json(t); if (!a) return;
            var s = a.StreetAddress || {}, p = a.PostalAddress || {};
            var v = { Prefix: a.Prefix, FirstName: a.FirstName, LastName: a.LastName, Title: a.Title, Organisation: a.Organisation,
                PhoneNumber: a.PhoneNumber, FaxNumber: a.FaxNumber, EmailAddress: a.EmailAddress,
                StreetAddress1: s.Address1, StreetAddress2: s.Address2, StreetSuburb: s.Suburb, StreetState: s.State, StreetPostCode: s.Postcode, StreetCountry: s.Country,
                PostalAddress1: p.Address1, PostalAddress2: p.Address2, PostalSuburb: p.Suburb, PostalState: p.State, PostalPostCode: p.Postcode, PostalCountry: p.Country };
            for (var k in v) { var el = select.form.elements[prefix + '_' + k]; if (el) el.value = v[k] || ''; }
            select.form.elements[prefix + '_rdoAddressNew'].value = 'False';
        });
    };
    // The comment popup marks the question's comments as read when it opens (data-get) and flips a comment's keep flag.
    wiz.get = function (url) { send('GET', url); return false; };
    wiz.clearUnfinished = function (button, url) {
        send('POST', url, {}, function (t) { if (t !== null) button.parentNode.hidden = true; });
    };
    // User searches: Home/ReassignSearch (GET) and Search/Users (POST) fill a select the form posts.
    wiz.findUsers = function (button, method, url, fields, select) {
        var data = {}, f = button.form;
        fields.forEach(function (n) { data[n] = f.elements[n].value; });
        if (method === 'GET') { url += (url.indexOf('?') < 0 ? '?' : '&') + new URLSearchParams(data); data = undefined; }
        send(method, url, data, function (t) {
            var list = f.elements[select];
            list.innerHTML = '';
            (json(t) || []).forEach(function (u) {
                var o = document.createElement('option');
                o.value = u.userGuid || u.Id;
                o.innerHTML = u.userName ? u.userName + ' (' + (u.firstName || '') + ' ' + (u.lastName || '') + ')' : u.first + ' ' + u.last;
                list.appendChild(o);
            });
        });
    };
    // Page start: keep the session alive, capture usage, load grids and prompts the page asks for; the progress page
    // asks for its job's status (data-status) until it is complete ("1"), then loads again to move on.
    document.addEventListener('DOMContentLoaded', function () {
        var f = form();
        document.querySelectorAll('[data-status]').forEach(function (e) {
            var poll = setInterval(function () { send('GET', e.getAttribute('data-status'), undefined, function (t) { if (t === '1') { clearInterval(poll); location.reload(); } }); }, 2000);
        });
        document.querySelectorAll('[data-grid]').forEach(function (box) { box.setAttribute('data-url', box.getAttribute('data-grid')); wiz.grid(box); });
        document.querySelectorAll('[data-get]').forEach(function (e) { wiz.get(e.getAttribute('data-get')); });
        document.querySelectorAll('[data-prompt]').forEach(function (box) { wiz.prompt(box.getAttribute('data-prompt'), box.id); });
        if (!f) return;
        f.addEventListener('click', function (e) {
            var a = e.target.closest('a.help-object');
            if (!a) return;
            e.preventDefault();
            if (!a.nextElementSibling) a.parentNode.appendChild(document.createElement('span'));
            wiz.help(a, f.getAttribute('data-object-help'), { objectId: a.getAttribute('data-objectid'), logGuid: a.getAttribute('data-log') });
        });
        var alive = f.getAttribute('data-keepalive');
        if (alive) setInterval(function () { send('GET', alive); }, +f.getAttribute('data-keepalive-period'));
        var capture = f.getAttribute('data-capture');
        if (capture) {
            var log = [], focus = {};
            f.addEventListener('focusin', function (e) { if (e.target.name) focus[e.target.name] = new Date(); });
            f.addEventListener('focusout', function (e) {
                var n = e.target.name;
                if (n && focus[n]) log.push({ LogGuid: f.elements.hidLogGuid.value, ControlID: n, FocusTimeUtc: focus[n].toISOString(), BlurTimeUtc: new Date().toISOString(), PageTitle: document.title });
            });
            var flush = function () { if (log.length) { send('POST', capture, JSON.stringify({ dataNodes: log })); log = []; } };
            f.addEventListener('submit', flush);
            window.addEventListener('pagehide', flush);
        }
    });
})(window.wiz = window.wiz || {});
