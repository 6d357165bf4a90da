<%@ Page Language="vb" %>
<!DOCTYPE html>
<html>
<head><title>LorleNo - News pubbliche</title><link href="Stili.css" rel="stylesheet" /></head>
<body>
<div class="header"><span class="logo">LorleNo</span></div>
<div class="content">
<h2>News pubbliche</h2>
<p>Le notizie che LorleNo rende pubbliche a tutti, senza bisogno di accedere.</p>
<ul>
    <li><a href="PubblicNewsToShow.aspx">Leggi le News</a></li>
    <li><a href="InsertPublicMailingList.aspx">Iscriviti alla mailing list per riceverle via e-mail</a></li>
    <li><a href="default.aspx">Torna alla pagina iniziale</a></li>
</ul>
</div>
<div class="footer">LorleNo - Intranet delle Stanze</div>
</body>
</html>
