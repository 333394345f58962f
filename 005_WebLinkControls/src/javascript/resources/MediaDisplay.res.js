// The media player of the pages (the MediaDisplay control), on the jQuery that WebLinkControls embeds: hidden until a
// media link calls showVideo, which plays the entry from the media handler; share shows the link that opens the
// player on this entry again (the page's mediaid parameter), download saves the media, close hides the player.
// Without the visitor's export right the control sends no download button: 11 element ids instead of 12.
function MediaDisplay(id, headerId, iconId, nameId, videoContainerId, videoId, sourceId, shareButtonId) {
    var hasDownload = arguments.length == 12;
    var downloadButtonId = hasDownload ? arguments[8] : null;
    var closeButtonId = arguments[hasDownload ? 9 : 8];
    var urlLinkContainerId = arguments[hasDownload ? 10 : 9];
    var urlLinkInputId = arguments[hasDownload ? 11 : 10];
    var control = $("#" + id);
    var video = $("#" + videoId)[0];
    var mediaUrl = "";
    var mediaName = "";

    control.hide();
    $("#" + urlLinkContainerId).hide();

    this.showVideo = function (dbid, name, entryId, mediaHandlerUrl, mimeType, host, returnPage) {
        mediaUrl = mediaHandlerUrl;
        mediaName = name;
        $("#" + nameId).text(name);
        $("#" + sourceId).attr({ src: mediaHandlerUrl, type: mimeType });
        $("#" + urlLinkInputId).val(host + returnPage + "&mediaid=" + entryId);
        $("#" + urlLinkContainerId).hide();
        control.show();
        video.autoplay = true;
        video.load();
    };

    // The buttons are in the page's form: each click ends here instead of posting it.
    $("#" + shareButtonId).click(function () {
        $("#" + urlLinkContainerId).toggle();
        $("#" + urlLinkInputId).select();
        return false;
    });
    if (hasDownload) {
        $("#" + downloadButtonId).click(function () {
            $("<a></a>").attr({ href: mediaUrl, download: mediaName })[0].click();
            return false;
        });
    }
    $("#" + closeButtonId).click(function () {
        video.pause();
        control.hide();
        return false;
    });
}
