# Hypsometric curve screen: the share of the basin's area above each elevation.
# Settings: Hypsometric_Curve.Renviron. Log: output_dir/Hypsometric_Curve.log

source("MELRARIO_Lib.r")
s <- read.settings("Hypsometric_Curve.Renviron",
                   c("dem_path", "output_dir", "basin_name", "cell_size_X", "cell_size_Y",
                     "remove_null", "sep.data", "altitude_col"))
write.log <- log.writer(file.path(s$output_dir, "Hypsometric_Curve.log"))

run.process(write.log, {
  if (grepl("\\.(csv|txt)$", s$dem_path, ignore.case = TRUE)) {
    # Points: each stands for a cell of cell_size_X x cell_size_Y.
    points <- read.table.sep(s$dem_path, s$sep.data)
    if (!s$altitude_col %in% names(points)) stop("Column '", s$altitude_col, "' not found in ", s$dem_path)
    z <- as.numeric(points[[s$altitude_col]])
    cell.area <- as.numeric(s$cell_size_X) * as.numeric(s$cell_size_Y)
  } else {
    dem <- raster::raster(s$dem_path)
    z <- raster::values(dem)
    cell.area <- prod(raster::res(dem))
  }
  write.log("Cells read: ", length(z), ", without elevation: ", sum(is.na(z)))
  # Without remove_null the cells without elevation still count in the basin's area.
  total.area <- if (s$remove_null == "1") sum(!is.na(z)) * cell.area else length(z) * cell.area
  z <- z[!is.na(z)]
  if (length(z) == 0) stop("No elevation in ", s$dem_path)
  # In the sorted values, the cells at or above an elevation start at its first position.
  z <- sort(z)
  elevation <- unique(z)
  area.above <- (length(z) - match(elevation, z) + 1) * cell.area
  curve <- data.frame(Elevation = elevation, Area_Above = area.above,
                      Share_Above = signif(area.above / total.area, 8))
  write.table(curve, file.path(s$output_dir, paste0(s$basin_name, "_Hypsometric_Curve.csv")),
              sep = s$sep.data, row.names = FALSE, quote = FALSE)
  pdf(file.path(s$output_dir, paste0(s$basin_name, "_Hypsometric_Curve.pdf")))
  plot(100 * curve$Share_Above, curve$Elevation, type = "s", main = s$basin_name,
       xlab = "Share of the area above [%]", ylab = "Elevation")
  dev.off()
  write.log("Basin ", s$basin_name, ": area ", total.area, ", elevation min ", min(z), ", mean ",
            signif(mean(z), 6), ", max ", max(z))
})
