function ShowHide(id)
{
	var e = document.getElementById(id);
	if (e) e.style.display = (e.style.display == "none") ? "" : "none";
}

function ShowHideGroup(id, iconId, openImage, closeImage)
{
	ShowHide(id);
	var icon = document.getElementById(iconId);
	if (icon) icon.src = (document.getElementById(id).style.display == "none") ? openImage : closeImage;
}
