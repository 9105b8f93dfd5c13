<%@ Page %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Security</title></head>
<body><p>Вы вошли.</p></body>
</html>
