// The recurrence options (RecurrencePattern.ascx) show the settings of the chosen frequency only:
// 0 hourly, 1 daily, 2 weekly, 3 monthly, 4 yearly, 5 every few minutes.
function changeView(view) {
    var panels = document.querySelectorAll('[data-recurrence-view]');
    for (var i = 0; i < panels.length; i++) {
        panels[i].style.display = panels[i].getAttribute('data-recurrence-view') == view ? '' : 'none';
    }
}
