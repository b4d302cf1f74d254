// The dashboard: one Google chart from each report action of TrackerController
var charts = {
    TotalsByUserInPeriod: 'ColumnChart',
    TotalsByUser: 'ColumnChart',
    TotalsByFeature: 'PieChart',
    DeviceUtilisation: 'Table',
    OverallProgress: 'LineChart',
    LiveLocations: 'Table'
};

function drawChart(action, query) {
    fetch('/Tracker/' + action + query, { credentials: 'same-origin' })
        .then(function (response) { return response.json(); })
        .then(function (json) {
            var chart = new google.visualization[charts[action]](document.getElementById(action));
            chart.draw(new google.visualization.DataTable(json));
        });
}

function drawPeriod() {
    drawChart('TotalsByUserInPeriod', '?period=' + document.getElementById('period').value);
}

google.charts.load('current', { packages: ['corechart', 'table'] });
google.charts.setOnLoadCallback(function () {
    drawPeriod();
    drawChart('TotalsByUser', '');
    drawChart('TotalsByFeature', '');
    drawChart('DeviceUtilisation', '');
    drawChart('OverallProgress', '');
    drawChart('LiveLocations', '?maxage=72');
});
