// The thumbnail pane of the document viewer (the ThumbDisplay8 control) for documents up to its paging threshold:
// every page's thumbnail from the thumbnail handler, the page shown marked; a click shows that page through
// "PageChange" (PageDisplay8.res.js), which the pager and the page displays follow. Loaded before jQuery (DocView9
// includes it in the page's head), so jQuery is used only once the page is ready.
function ThumbDisplay8s(divId, thumbPanelId, docId, pageCount, dbOrRepoParam) {
    var self = this;
    var strings = {};
    this.dummyThumbUrl = "";
    this.errorThumbUrl = "";

    this.setLocalizedStrings = function (localizedStrings) {
        strings = localizedStrings;
    };

    this.initialize = function (pageNumber) {
        for (var page = 1; page <= pageCount; page++) {
            $("#" + thumbPanelId).append(makeThumb(page));
        }
        self.OnPageChange("TheThumbDisplay8", { newPage: pageNumber });
        $.subscribe("PageChange", self, "OnPageChange");
    };

    this.OnPageChange = function (publisherName, data) {
        $("#" + thumbPanelId + " img").attr("class", "ThumbDisplayImage");
        $("#" + thumbPanelId + " img[data-page='" + data.newPage + "']").attr("class", "ThumbDisplaySelectedImage");
    };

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
        loader.src = "ThumbnailImageData.aspx?dId=" + docId + "&pageNum=" + page + "&" + dbOrRepoParam;
        var link = $("<a href='javascript:void(0);'></a>").append(image).click(function () {
            $.publish("PageChange", "TheThumbDisplay8", { newPage: page });
            return false;
        });
        return $("<div class='ThumbDisplayDiv'></div>").append(link, $("<div class='ThumbDisplayPageNumber'></div>").text(page));
    }
}
