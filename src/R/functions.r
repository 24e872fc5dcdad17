# functions.r: elevation bands of the EBC screen.

# Cuts one subbasin's DEM into the fewest equal bands no higher than dz (each band holds the
# cells from its lower limit up to, not including, its upper limit; the top band includes it),
# split into glacier (1) and other (0) parts where a glacier raster is given.
# Returns the band polygons with ID, BAND, ZMIN, ZMAX, ZMEAN, AREA, GLACIER.
elevation.bands <- function(dem, subbasin, id, dz, glacier = NULL) {
  r <- raster::mask(raster::crop(dem, subbasin), subbasin)
  z <- raster::values(r)
  zmin <- min(z, na.rm = TRUE); zmax <- max(z, na.rm = TRUE)
  n <- max(1, ceiling((zmax - zmin) / dz))
  limits <- zmin + (zmax - zmin) / n * (0:n)
  band <- findInterval(z, limits, rightmost.closed = TRUE, all.inside = TRUE)
  ice <- if (is.null(glacier)) rep(0, length(z)) else {
    g <- raster::values(raster::rasterize(glacier, r, field = 1))
    ifelse(is.na(g), 0, 1)
  }
  codes <- ifelse(is.na(z), NA, band * 2 + ice)
  code <- raster::setValues(r, codes)
  polygons <- raster::rasterToPolygons(code, dissolve = TRUE)
  value <- polygons@data[[1]]
  b <- value %/% 2
  cell.area <- prod(raster::res(r))
  polygons@data <- data.frame(ID = id, BAND = as.integer(b), ZMIN = limits[b], ZMAX = limits[b + 1],
    ZMEAN = sapply(value, function(v) mean(z[which(codes == v)])),
    AREA = sapply(value, function(v) sum(codes == v, na.rm = TRUE)) * cell.area,
    GLACIER = as.integer(value %% 2))
  sp::spChFIDs(polygons, paste(id, value, sep = "_"))
}
