# Elevation bands (EBC) screen. Settings: the .Renviron that R loads at start-up.
# Logs: OUTPUT_NAME/<subbasins>_<DELTA_Z_MAX>EBC.log (progress) and OUTPUT_NAME/EBC.log (outcome).

source("MELRARIO_Lib.r")
source("functions.r")
setting <- function(name) Sys.getenv(name)
dz.text <- setting("DELTA_Z_MAX")
base <- file.path(setting("OUTPUT_NAME"), paste0(tools::file_path_sans_ext(basename(setting("SBV_FILENAME"))), "_", dz.text))
progress <- log.writer(paste0(base, "EBC.log"))
write.log <- function(...) {
  progress(...)
  log.writer(file.path(setting("OUTPUT_NAME"), "EBC.log"))(...)
}

run.process(write.log, {
  dem <- raster::raster(setting("MNT_FILENAME"))
  subbasins <- rgdal::readOGR(setting("SBV_FILENAME"), verbose = FALSE, stringsAsFactors = FALSE)
  id.field <- setting("SBV_ID_FIELD")
  if (!id.field %in% names(subbasins)) stop("The subbasins file has no field ", id.field)
  glacier <- if (setting("GLACIER_FILENAME") == "") NULL else
    rgdal::readOGR(setting("GLACIER_FILENAME"), verbose = FALSE)
  dz <- as.numeric(dz.text)
  bands <- NULL
  for (i in seq_along(subbasins)) {
    id <- subbasins@data[[id.field]][i]
    b <- elevation.bands(dem, subbasins[i, ], id, dz, glacier)
    bands <- if (is.null(bands)) b else rbind(bands, b)
    progress("Subbasin ", id, ": ", max(b$BAND), " band(s)")
  }
  if (setting("WRITE_SHAPE") == "1") {
    rgdal::writeOGR(bands, setting("OUTPUT_NAME"), paste0(basename(base), "m_poly"), "ESRI Shapefile",
                    overwrite_layer = TRUE)
  }
  if (setting("WRITE_PARA") == "1") {
    xy <- sp::coordinates(rgeos::gCentroid(bands, byid = TRUE))
    write.table(data.frame(bands@data, X = xy[, 1], Y = xy[, 2]), paste0(base, "m_para.csv"),
                sep = ",", row.names = FALSE, quote = FALSE)
  }
  if (setting("WRITE_PDF") == "1") {
    pdf(paste0(base, "m.pdf"))
    for (id in unique(bands$ID)) {
      part <- bands[bands$ID == id, ]
      sp::plot(part, col = terrain.colors(max(part$BAND))[part$BAND], main = paste("Subbasin", id))
      if (!is.null(glacier)) sp::plot(part[part$GLACIER == 1, ], density = 20, add = TRUE)
    }
    dev.off()
  }
  write.log(length(bands), " band polygons for ", length(subbasins), " subbasins")
})
