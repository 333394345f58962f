// The PDF dialog of the document viewer (the PdfDialog8 control), on the jQuery that WebLinkControls embeds. The PDF
// link opens it and Cancel closes it. Download checks the page range, records the export reason when one is needed
// (ExportReason.aspx), starts the export (GeneratePDF.aspx answers the job's key) and opens the transition page
// (PDFTransition.aspx), which follows the job until it is done and then opens the PDF, or shows its error.
function PdfDialog8(docId, generatorUrl, transitionUrl, exportReasonUrl, openLinkId, pageRangeBoxId, downloadButtonId,
    cancelButtonId, watermarkListId, dialogId, reasonListId, commentId, hasRight, autoLaunch, isMobile) {
    var strings = {};
    var watermarkVisible = false;
    var needsReason = false;
    var maximumPages = 0;
    var dialog = $("#" + dialogId).add("#fog");

    this.initialize = function (showWatermark, documentId, reasonNeeded, reasonCount, maxPages) {
        watermarkVisible = showWatermark;
        needsReason = reasonNeeded && reasonCount > 0;
        maximumPages = maxPages;
        dialog.hide();
        $("#" + openLinkId).click(function () {
            if (hasRight && !$(this).hasClass("Disabled")) {
                dialog.show();
            }
            return false;
        });
        $("#" + cancelButtonId).click(function () {
            dialog.hide();
            return false;
        });
        $("#" + downloadButtonId).click(function () {
            download();
            return false;
        });
        // The page asked for the PDF straight away: it runs once the strings are set.
        if (autoLaunch) {
            setTimeout(download, 0);
        }
    };

    this.setLocalizedStrings = function (localizedStrings) {
        strings = localizedStrings;
    };

    function download() {
        var range = parsePageRange($("#" + pageRangeBoxId).val());
        if (range == null) {
            alert(strings.STR_PDF_PAGE_RANGE_ERROR);
            return;
        }
        if (range.truncated && !confirm(strings.STR_CONFIRM_PAGE_TRUNC_1 + " " + maximumPages + " " + strings.STR_CONFIRM_PAGE_TRUNC_2)) {
            return;
        }
        if (!needsReason) {
            generate(range.text);
            return;
        }
        var reason = $("#" + reasonListId).val();
        if (!reason) {
            alert(strings.STR_EXPORT_AUDIT_REASON_ERROR);
            return;
        }
        var reasonQuery = $.param({ DOCID: docId, ID: reason, Comment: $("#" + commentId).val() });
        $.get(exportReasonUrl + (exportReasonUrl.indexOf("?") < 0 ? "?" : "&") + reasonQuery)
            .done(function () { generate(range.text); })
            .fail(function () { alert(strings.STR_EXPORT_AUDIT_REASON_XHR_ERROR); });
    }

    function generate(pageRange) {
        var query = { Key: docId, PageRange: pageRange, Watermark: watermarkVisible ? $("#" + watermarkListId)[0].selectedIndex : "" };
        $.get(generatorUrl, query, null, "text")
            .done(function (answer) {
                var key = /<key>([^<]+)<\/key>/.exec(answer);
                if (key == null) {
                    alert(strings.STR_PDF_GENERATION_ERROR);
                    return;
                }
                var jobUrl = transitionUrl + "?Key=" + encodeURIComponent(key[1]);
                if (autoLaunch || isMobile) {
                    window.location.href = jobUrl;
                } else if (window.open(jobUrl) == null) {
                    alert(strings.STR_PDF_POPUP_BLOCKED);
                } else {
                    dialog.hide();
                }
            })
            .fail(function () { alert(strings.STR_PDF_CONNECTION_ERROR); });
    }

    // Pages and ranges as GeneratePDF reads them ("1-3, 5, 8"), from page 1 up, each range upwards; null when the text
    // is not one. A range of more than the maximum number of pages is cut to its first pages (truncated).
    function parsePageRange(text) {
        var kept = [];
        var count = 0;
        var parts = $.trim(text).split(/\s*,\s*/);
        for (var i = 0; i < parts.length; i++) {
            var found = /^(\d+)(?:\s*-\s*(\d+))?$/.exec(parts[i]);
            var from = found ? found[1] - 0 : 0;
            var to = found && found[2] ? found[2] - 0 : from;
            if (from < 1 || to < from) {
                return null;
            }
            if (count + to - from + 1 > maximumPages) {
                if (count < maximumPages) {
                    kept.push(from + "-" + (from + maximumPages - count - 1));
                }
                return { text: kept.join(","), truncated: true };
            }
            kept.push(from + "-" + to);
            count += to - from + 1;
        }
        return { text: text, truncated: false };
    }
}
