// The thumbnail pane of the document viewer (the ThumbDisplay8 control) for documents over its paging threshold:
// the thumbnails of one set of pages, with the previous and next set links and a page box whose Go shows that page.
// The page shown is marked and its set shown; a click on a thumbnail or Go shows a page through "PageChange"
// (PageDisplay8.res.js), which the pager and the page displays follow. Loaded before jQuery (DocView9 includes it in
// the page's head), so jQuery is used only once the page is ready.
function ThumbDisplay8(divId, pageBoxId, goId, prevSetId, nextSetId, thumbPanelId, docId, pageCount, dbParam) {
    // Pages in a set, as the control's server side counts them (ThumbMinPageSize).
    var setSize = 4;
    var self = this;
    var strings = {};
    var firstPage = 1;
    this.dummyThumbUrl = "";
    this.errorThumbUrl = "";

    this.setLocalizedStrings = function (localizedStrings) {
        strings = localizedStrings;
    };

    this.initialize = function (pageNumber) {
        $("#" + prevSetId).click(function () {
            showSet(firstPage - setSize);
            return false;
        });
        $("#" + nextSetId).click(function () {
            showSet(firstPage + setSize);
            return false;
        });
        $("#" + goId).click(function () {
            var page = Math.min(Math.max(1, parseInt($("#" + pageBoxId).val(), 10) || 1), pageCount);
            $.publish("PageChange", "TheThumbDisplay8", { newPage: page });
            return false;
        });
        self.OnPageChange("TheThumbDisplay8", { newPage: pageNumber });
        $.subscribe("PageChange", self, "OnPageChange");
    };

    this.OnPageChange = function (publisherName, data) {
        var page = data.newPage - 0;
        if (page < firstPage || page >= firstPage + setSize || $("#" + thumbPanelId).is(":empty")) {
            showSet(page - (page - 1) % setSize);
        }
        $("#" + thumbPanelId + " img").attr("class", "ThumbDisplayImage");
        $("#" + thumbPanelId + " img[data-page='" + page + "']").attr("class", "ThumbDisplaySelectedImage");
    };

    function showSet(first) {
        if (first < 1 || first > pageCount) {
            return;
        }
        firstPage = first;
        $("#" + thumbPanelId).empty();
        for (var page = first; page < first + setSize && page <= pageCount; page++) {
            $("#" + thumbPanelId).append(makeThumb(page));
        }
        $("#" + prevSetId).toggleClass("ThumbDisplayLinkInactive", first == 1);
        $("#" + nextSetId).toggleClass("ThumbDisplayLinkInactive", first + setSize > pageCount);
    }

    // The loading image stands in until the page's thumbnail has loaded, the error image if it fails.
    function makeThumb(page) {
        var image = $("<img class='ThumbDisplayImage' />").attr({ src: self.dummyThumbUrl, alt: strings.STR_LOADING, "data-page": page });
        var loader = new Image();
        loader.onload = function () {
            image.attr({ src: loader.src, alt: strings.STR_CONTEXT_PREFIX_1 + page });
        };
        loader.onerror = function () {
            image.attr({ src: self.errorThumbUrl, alt: strings.STR_ERR_LOADING_THUMBNAIL, title: strings.STR_ERR_LOADING_THUMBNAIL });
        };
        loader.src = "ThumbnailImageData.aspx?dId=" + docId + "&pageNum=" + page + "&" + dbParam;
        var link = $("<a href='javascript:void(0);'></a>").append(image).click(function () {
            $.publish("PageChange", "TheThumbDisplay8", { newPage: page });
            return false;
        });
        return $("<div class='ThumbDisplayDiv'></div>").append(link, $("<div class='ThumbDisplayPageNumber'></div>").text(page));
    }
}
