# Shapefile to coordinates screen: a point per polygon at its centroid, with the polygon's mean
# elevation. Settings: shp2crd.Renviron. Log: outputDir/shp2crd.log

source("MELRARIO_Lib.r")
source("DS_support_functions.r")
s <- read.settings("shp2crd.Renviron", c("fName.polygons", "fName.elevation", "outputDir", "outputName"))
write.log <- log.writer(file.path(s$outputDir, "shp2crd.log"))

run.process(write.log, {
  polygons <- read.polygons(s$fName.polygons)
  write.log("Polygons read: ", length(polygons))
  xy <- polygon.centroids(polygons)
  data <- polygons@data
  data$X <- xy[, 1]
  data$Y <- xy[, 2]
  data$Z <- if (s$fName.elevation == "") NA_real_ else polygon.means(polygons, raster::raster(s$fName.elevation))
  write.log("Elevation: ", if (s$fName.elevation == "") "none" else s$fName.elevation)
  points <- sp::SpatialPointsDataFrame(xy, data, proj4string = polygons@proj4string)
  rgdal::writeOGR(points, s$outputDir, tools::file_path_sans_ext(s$outputName), "ESRI Shapefile",
                  overwrite_layer = TRUE)
  write.log("Points written: ", file.path(s$outputDir, s$outputName))
})
