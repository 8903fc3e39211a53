var mediaCacheUrl = decodeURIComponent('%mediacacheurl%');
var mediaCacheFile = decodeURIComponent('%cachedfilename%');
