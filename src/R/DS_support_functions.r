# DS_support_functions.r: polygon and grid helpers shared by the data spatialization and
# shapefile to coordinates screens.

read.polygons <- function(file) {
  rgdal::readOGR(file, verbose = FALSE, stringsAsFactors = FALSE)
}

# Centroid (X, Y) of each polygon.
polygon.centroids <- function(polygons) {
  sp::coordinates(rgeos::gCentroid(polygons, byid = TRUE))
}

# Mean of the raster's cells whose centres lie in each polygon.
polygon.means <- function(polygons, grid) {
  as.vector(raster::extract(grid, polygons, fun = mean, na.rm = TRUE))
}
