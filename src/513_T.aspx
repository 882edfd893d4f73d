<%@ Page Language="C#" AutoEventWireup="false" Inherits="LorveRix._513_TC" %>
<!DOCTYPE html>
<html>
<head>
    <title>513_T</title>
</head>
<body>
</body>
</html>
