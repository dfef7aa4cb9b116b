<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="AspxMigradorFicheros.aspx.vb" Inherits="AspxMigradorFicheros" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>Migrador de ficheros</title>
    <link id="MyFavicon" runat="server" rel="icon" href="data:," />
    <style>
        body { font-family: sans-serif; font-size: 13px; }
        .rojo { color: #b00000; }
        .verde { color: #007000; }
        .listado { display: inline-block; vertical-align: top; margin-right: 2em; }
    </style>
</head>
<body>
    <form id="form1" runat="server">
        <h1>Migrador de ficheros</h1>
        <p>
            Origen: <asp:DropDownList ID="ddlOrigen" runat="server" AutoPostBack="true" />
            Destino: <asp:DropDownList ID="ddlDestino" runat="server" AutoPostBack="true" />
            Timeout (s): <asp:TextBox ID="txtTimeout" runat="server" Text="30" Columns="4" />
            <asp:CheckBox ID="chkDescartarFicherosNulos" runat="server" Text="Descartar ficheros nulos" />
        </p>
        <p>
            Mover <asp:TextBox ID="txtNumAMover" runat="server" Text="1" Columns="4" /> ficheros
            desde la posici&oacute;n <asp:TextBox ID="txtPosInicial" runat="server" Text="1" Columns="4" />
            <asp:CheckBox ID="chkMantenerOrigen" runat="server" Text="Mantener origen" />
            <asp:Button ID="btnMigrar" runat="server" Text="Migrar" />
        </p>
        <p>
            Log:
            <asp:DropDownList ID="ddlTipoLog" runat="server">
                <asp:ListItem Value="ninguno">Ninguno</asp:ListItem>
                <asp:ListItem Value="errores">Errores</asp:ListItem>
                <asp:ListItem Value="éxitos">Éxitos</asp:ListItem>
                <asp:ListItem Value="todos" Selected="True">Todos</asp:ListItem>
            </asp:DropDownList>
        </p>
        <p><asp:Literal ID="ltlLog" runat="server" /></p>
        <div class="listado">
            <h2>Origen: <asp:Literal ID="ltlOrigenTitulo" runat="server" /></h2>
            <asp:Label ID="lblOrigen" runat="server" />
            Filas por p&aacute;gina: <asp:TextBox ID="txtBdNumFilasPagina" runat="server" Text="10" Columns="4" />
            <asp:Button ID="btnOrigenRefrescar" runat="server" Text="Refrescar" />
            <asp:GridView ID="gvOrigen" runat="server" AllowPaging="true" PageSize="10" />
        </div>
        <div class="listado">
            <h2>Destino: <asp:Literal ID="ltlDestinoTitulo" runat="server" /></h2>
            <asp:Label ID="lblDestino" runat="server" />
            Filas por p&aacute;gina: <asp:TextBox ID="txtLlNumFilasPagina" runat="server" Text="10" Columns="4" />
            <asp:Button ID="btnDestinoRefrescar" runat="server" Text="Refrescar" />
            <asp:GridView ID="gvDestino" runat="server" AllowPaging="true" PageSize="10" />
        </div>
    </form>
</body>
</html>
