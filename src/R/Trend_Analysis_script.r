# Trend analysis screen: a trend test on each station's yearly values.
# Settings: Trend_Analysisi.Renviron. Log: outputDir/Trend_Analysis.log

source("MELRARIO_Lib.r")
source("Trend_Lib.r")
s <- read.settings("Trend_Analysisi.Renviron",
                   c("inputDir", "outputDir", "sep.data", "coord_file", "shape_file", "StationName",
                     "Pattern", "Type_Method", "Significance_Level", "Type_Data", "Column_Data",
                     "Unit_Data", "Time_Interval", "North_South"))
write.log <- log.writer(file.path(s$outputDir, "Trend_Analysis.log"))

run.process(write.log, {
  level <- suppressWarnings(as.numeric(s$Significance_Level))
  # Linear Regression is run without a level from the screen: 0.05 gives its verdict.
  if (s$Type_Method == "Linear Regression" && s$Significance_Level == "") level <- 0.05
  if (is.na(level)) stop("The significance level '", s$Significance_Level, "' is not a number")
  stations <- read.stations(s$inputDir, s$Pattern, s$StationName, s$Column_Data, s$sep.data)
  results <- NULL
  pdf(file.path(s$outputDir, "Trend_Analysis.pdf"))
  for (name in names(stations)) {
    yearly <- yearly.values(stations[[name]], s$Type_Data)
    yearly <- yearly[!is.na(yearly$Value), ]
    if (nrow(yearly) < 3) stop("Station ", name, " has fewer than three years of values")
    r <- trend.test(s$Type_Method, yearly$Value, yearly$Year)
    verdict <- trend.verdict(r, level)
    results <- rbind(results, data.frame(Station = name, Method = s$Type_Method,
                                         Statistic = signif(r$statistic, 6), P_Value = signif(r$p.value, 6),
                                         Slope = signif(r$slope, 6), Change_Year = r$change.year,
                                         Trend = verdict))
    plot(yearly$Year, yearly$Value, type = "b", main = paste(name, "-", s$Type_Method, "-", verdict),
         xlab = "Year", ylab = paste0(s$Column_Data, " [", s$Unit_Data, "]"))
    if (!is.na(r$slope)) abline(median(yearly$Value) - r$slope * median(yearly$Year), r$slope, col = "red")
    if (!is.na(r$change.year)) abline(v = r$change.year - 0.5, col = "red")
    write.log(name, ": ", s$Type_Method, " statistic ", signif(r$statistic, 6), ", p-value ",
              signif(r$p.value, 6), ": ", verdict)
  }
  if (s$coord_file != "") {
    station.map(read.coordinates(s$coord_file, s$sep.data), s$shape_file,
                setNames(results$Trend, results$Station), paste(s$Type_Method, "trend"))
  }
  dev.off()
  write.table(results, file.path(s$outputDir, "Trend_Analysis.csv"), sep = s$sep.data,
              row.names = FALSE, quote = FALSE)
})
