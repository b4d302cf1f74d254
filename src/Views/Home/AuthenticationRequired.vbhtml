<!DOCTYPE html>
<html>
<head><title>Authentication required</title></head>
<body>
    <h1>Authentication required</h1>
    <form method="get" action="@Url.Action("Index", "Home")">
        <label>Company <input name="Company" /></label>
        <label>Key <input name="Key" type="password" /></label>
        <input type="submit" value="Open dashboard" />
    </form>
</body>
</html>
