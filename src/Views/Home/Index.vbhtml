<!DOCTYPE html>
<html>
<head>
    <title>@ViewBag.Company dashboard</title>
    <script src="https://www.gstatic.com/charts/loader.js"></script>
    @Scripts.Render("~/bundles/dashboard")
</head>
<body>
    <h1>@ViewBag.Company</h1>
    <h2>Recorded by user in
        <select id="period" onchange="drawPeriod()">
            <option value="today">today</option>
            <option value="yesterday">yesterday</option>
            <option value="thisweek">this week</option>
            <option value="lastweek">last week</option>
            <option value="all">all time</option>
        </select></h2>
    <div id="TotalsByUserInPeriod"></div>
    <h2>Totals by user</h2><div id="TotalsByUser"></div>
    <h2>Totals by feature</h2><div id="TotalsByFeature"></div>
    <h2>Device utilisation</h2><div id="DeviceUtilisation"></div>
    <h2>Overall progress</h2><div id="OverallProgress"></div>
    <h2>Live locations</h2><div id="LiveLocations"></div>
</body>
</html>
